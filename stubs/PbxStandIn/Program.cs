// A stand-in for the Innovaphone PBX's SOAP user service (/PBX0/user.soap, rpc/encoded, namespace
// http://innovaphone.com/pbx), for running 003_InnovaphoneSOAP on a machine without that PBX.
// It answers Initialize, UserInitialize, End, FindUser and Admin (show/modify of one user) over
// its own small user store, checks the Basic credentials it was started with, and hands its users
// back on GET /users in the data-file format and its open sessions on GET /sessions, one a line.
//
// Start: dotnet PbxStandIn.dll ADDRESS:PORT USER PASSWORD USERS-FILE
// USERS-FILE: one user per line, fields separated by ';':
//   guid;cn;dn;h323;e164;type;filter;cd-filter;hw-id      (lines starting with '#' are skipped)
using System.Net;
using System.Text;
using System.Xml.Linq;

if (args.Length < 4)
{
    Console.Error.WriteLine("usage: PbxStandIn ADDRESS:PORT USER PASSWORD USERS-FILE");
    return 2;
}
var store = new PbxStore(File.ReadAllLines(args[3]));
string expectedAuth = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(args[1] + ":" + args[2]));
var listener = new HttpListener();
listener.Prefixes.Add("http://" + args[0] + "/");
listener.Start();
Console.WriteLine("PbxStandIn listening on http://" + args[0] + "/PBX0/user.soap");

while (true)
{
    var ctx = await listener.GetContextAsync();
    try { Handle(ctx); }
    catch (Exception ex) { Console.Error.WriteLine(ex); }
    finally { ctx.Response.Close(); }
}

void Handle(HttpListenerContext ctx)
{
    var req = ctx.Request;
    var res = ctx.Response;
    if (req.Headers["Authorization"] != expectedAuth)
    {
        res.StatusCode = 401;
        res.AddHeader("WWW-Authenticate", "Basic realm=\"PBX\"");
        return;
    }
    string path = req.Url.AbsolutePath;
    if (req.HttpMethod == "GET" && path == "/users")
    {
        Write(res, 200, "text/plain", store.Dump());
        return;
    }
    if (req.HttpMethod == "GET" && path == "/sessions")
    {
        Write(res, 200, "text/plain", store.Sessions());
        return;
    }
    if (req.HttpMethod != "POST" || path != "/PBX0/user.soap")
    {
        res.StatusCode = 404;
        return;
    }
    string body = new StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd();
    var call = XDocument.Parse(body).Root.Elements().First(e => e.Name.LocalName == "Body").Elements().First();
    string Arg(string name) => call.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value ?? "";
    try
    {
        string answer = store.Call(call.Name.LocalName, Arg);
        Write(res, 200, "text/xml; charset=utf-8", Soap.Envelope(answer));
    }
    catch (PbxFault f)
    {
        Write(res, 500, "text/xml; charset=utf-8", Soap.Envelope(
            "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" + SecurityEsc(f.Message) + "</faultstring></soap:Fault>"));
    }
}

static void Write(HttpListenerResponse res, int status, string type, string text)
{
    byte[] bytes = Encoding.UTF8.GetBytes(text);
    res.StatusCode = status;
    res.ContentType = type;
    res.ContentLength64 = bytes.Length;
    res.OutputStream.Write(bytes);
}

static string SecurityEsc(string s) => System.Security.SecurityElement.Escape(s);

class PbxFault(string message) : Exception(message);

static class Soap
{
    public static string Envelope(string body) =>
        "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"" +
        " xmlns:soapenc=\"http://schemas.xmlsoap.org/soap/encoding/\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"" +
        " xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:tns=\"http://innovaphone.com/pbx\">" +
        "<soap:Body soap:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\">" + body + "</soap:Body></soap:Envelope>";

    // An rpc/encoded answer: the return value first, then the out parameters by name.
    public static string Response(string op, params (string name, string type, string value)[] parts) =>
        "<tns:" + op + "Response>" +
        string.Concat(parts.Select(p => "<" + p.name + " xsi:type=\"" + p.type + "\">" + p.value + "</" + p.name + ">")) +
        "</tns:" + op + "Response>";
}

class PbxStore
{
    // The user attributes the data file and the Admin XML carry, in file order.
    static readonly string[] Fields = { "guid", "cn", "dn", "h323", "e164", "type", "filter", "cd-filter", "hw-id" };
    readonly List<Dictionary<string, string>> users = new();
    readonly HashSet<int> sessions = new();
    int nextSession = 1;
    readonly object gate = new();

    public PbxStore(IEnumerable<string> lines)
    {
        foreach (var line in lines)
        {
            if (line.Trim().Length == 0 || line.StartsWith("#")) continue;
            var parts = line.Split(';');
            users.Add(Fields.Select((f, i) => (f, v: i < parts.Length ? parts[i] : "")).ToDictionary(p => p.f, p => p.v));
        }
    }

    public string Dump()
    {
        lock (gate)
            return "#" + string.Join(";", Fields) + "\n" +
                   string.Concat(users.Select(u => string.Join(";", Fields.Select(f => u[f])) + "\n"));
    }

    public string Sessions()
    {
        lock (gate)
            return string.Concat(sessions.Select(s => s + "\n"));
    }

    public string Call(string op, Func<string, string> arg)
    {
        lock (gate)
        {
            switch (op)
            {
                case "Initialize":
                    int s = nextSession++;
                    sessions.Add(s);
                    return Soap.Response(op, ("return", "xsd:int", s.ToString()), ("key", "xsd:int", (s * 7919 % 65536).ToString()));
                case "UserInitialize":
                    OpenSession(arg("session"));
                    return Soap.Response(op, ("return", "xsd:int", (1000 + int.Parse(arg("session"))).ToString()));
                case "End":
                    sessions.Remove(OpenSession(arg("session")));
                    return Soap.Response(op);
                case "FindUser":
                    return FindUser(arg("cn"), int.Parse(arg("count")));
                case "Admin":
                    return Soap.Response(op, ("return", "xsd:string", System.Security.SecurityElement.Escape(Admin(arg("xml")))));
                default:
                    throw new PbxFault("unknown operation " + op);
            }
        }
    }

    int OpenSession(string text)
    {
        if (!int.TryParse(text, out int s) || !sessions.Contains(s)) throw new PbxFault("no such session " + text);
        return s;
    }

    // Users in cn order from the given cn on (that cn included), at most count of them.
    string FindUser(string cn, int count)
    {
        var page = users.Where(u => string.CompareOrdinal(u["cn"], cn) >= 0)
                        .OrderBy(u => u["cn"], StringComparer.Ordinal).Take(count).ToList();
        var items = page.Select(u => "<item xsi:type=\"tns:UserInfo\">" +
            string.Concat(new[] { "guid", "cn", "dn", "type", "e164", "h323" }.Select(f =>
                "<" + f + " xsi:type=\"xsd:string\">" + System.Security.SecurityElement.Escape(u[f]) + "</" + f + ">")) +
            "</item>");
        return "<tns:FindUserResponse><return xsi:type=\"soapenc:Array\" soapenc:arrayType=\"tns:UserInfo[" + page.Count + "]\">" +
               string.Concat(items) + "</return></tns:FindUserResponse>";
    }

    // <show><user cn=".."/></show> gives that user's element; <modify><user guid=".." .../></modify>
    // stores the attributes it carries and answers ok. Anything else is answered with an error.
    string Admin(string xml)
    {
        XElement cmd;
        try { cmd = XElement.Parse(xml); }
        catch (Exception) { return "<error reason=\"bad xml\"/>"; }
        var target = cmd.Elements().FirstOrDefault(e => e.Name.LocalName == "user");
        if (target == null) return "<error reason=\"no user element\"/>";
        if (cmd.Name == "show")
        {
            var u = users.FirstOrDefault(x => x["cn"] == (string)target.Attribute("cn"));
            if (u == null) return "<error reason=\"no such user\"/>";
            return new XElement("show", new XElement("user", Fields.Select(f => new XAttribute(f, u[f])))).ToString(SaveOptions.DisableFormatting);
        }
        if (cmd.Name == "modify")
        {
            string guid = (string)target.Attribute("guid");
            var u = guid != null ? users.FirstOrDefault(x => x["guid"] == guid)
                                 : users.FirstOrDefault(x => x["cn"] == (string)target.Attribute("cn"));
            if (u == null) return "<error reason=\"no such user\"/>";
            foreach (var a in target.Attributes())
                if (Fields.Contains(a.Name.LocalName)) u[a.Name.LocalName] = a.Value;
            return "<ok/>";
        }
        return "<error reason=\"unknown command\"/>";
    }
}
