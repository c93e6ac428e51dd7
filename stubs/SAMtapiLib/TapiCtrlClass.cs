// Stand-in for the TAPI COM control "SAMtapiLib" (a telephony control registered on Windows).
// 004's init_tapi only creates a TapiCtrlClass; this machine has no TAPI and no COM, so the class
// holds nothing but the ProgId that CreateObject would look for.
using System.Runtime.InteropServices;

namespace SAMtapiLib
{
    [ProgId("SAMtapiLib.TapiCtrl")]
    public class TapiCtrlClass
    {
    }
}
