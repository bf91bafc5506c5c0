/* Device stand-in for kernel32's GetVolumeInformationA, which only Windows has.
   Built into libkernel32.so, where Mono finds the library's Declare. The volume serial
   number is the low 32 bits of the root file system's id; the volume name is empty. */
#include <sys/statvfs.h>

int GetVolumeInformationA(const char *rootPathName, char *volumeNameBuffer, int volumeNameSize,
                          int *volumeSerialNumber, int *maximumComponentLength, int *fileSystemFlags,
                          char *fileSystemNameBuffer, int fileSystemNameSize)
{
    struct statvfs vfs;

    if (statvfs("/", &vfs) != 0)
        return 0;
    *volumeSerialNumber = (int)(unsigned int)vfs.f_fsid;
    if (volumeNameSize > 0)
        volumeNameBuffer[0] = '\0';
    return 1;
}
