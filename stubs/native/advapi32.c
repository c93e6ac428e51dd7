/* Stand-in for the Windows DLL advapi32.dll (built as libadvapi32.so): the two security-descriptor
 * calls that 004_SAMnetSrv/src/Globals.vb declares. The descriptor is filled in as Windows does in
 * the 20-byte layout the code allocates (SECURITY_DESCRIPTOR_MIN_LENGTH); the pipe stand-in in
 * libkernel32.so does not read it (its sockets are guarded by file permissions). */
#include <stdint.h>
#include <string.h>

#define SE_DACL_PRESENT 0x0004
#define SE_DACL_DEFAULTED 0x0008

typedef struct { uint8_t Revision, Sbz1; uint16_t Control; uint32_t Owner, Group, Sacl, Dacl; } sd_t;

int InitializeSecurityDescriptor(int pSecurityDescriptor, int dwRevision) {
    sd_t *sd = (sd_t *)(intptr_t)pSecurityDescriptor;
    if (!sd) return 0;
    memset(sd, 0, sizeof *sd);
    sd->Revision = (uint8_t)dwRevision;
    return 1;
}

int SetSecurityDescriptorDacl(int pSecurityDescriptor, int bDaclPresent, int pDacl, int bDaclDefaulted) {
    sd_t *sd = (sd_t *)(intptr_t)pSecurityDescriptor;
    if (!sd) return 0;
    sd->Control &= ~(SE_DACL_PRESENT | SE_DACL_DEFAULTED);
    if (bDaclPresent) sd->Control |= SE_DACL_PRESENT;
    if (bDaclPresent && bDaclDefaulted) sd->Control |= SE_DACL_DEFAULTED;
    sd->Dacl = bDaclPresent ? (uint32_t)pDacl : 0;
    return 1;
}
