/*
 * Stand-in for the Windows kernel32.dll functions BTLNET calls through P/Invoke
 * (CBridgeTrader.ClientID): GetVolumeInformation and GetDiskFreeSpaceEx. On Linux they
 * describe the file system that holds "/" (whatever drive the caller names): its id as the
 * volume serial number and its sizes in bytes. BTLNET.dll.config maps kernel32.dll to this
 * library; build.sh compiles it (cc -shared -fPIC -o stubs/native/libkernel32.so ...).
 */
#include <stdint.h>
#include <string.h>
#include <sys/statvfs.h>

int GetVolumeInformation(const char *rootPathName, char *volumeNameBuffer, int volumeNameSize,
                         int32_t *volumeSerialNumber, uint32_t *maximumComponentLength,
                         uint32_t *fileSystemFlags, char *fileSystemNameBuffer, int fileSystemNameSize)
{
    struct statvfs st;
    (void)rootPathName;
    if (statvfs("/", &st) != 0)
        return 0;
    if (volumeNameBuffer && volumeNameSize > 0)
        volumeNameBuffer[0] = '\0';
    if (fileSystemNameBuffer && fileSystemNameSize > 0)
        fileSystemNameBuffer[0] = '\0';
    if (volumeSerialNumber)
        *volumeSerialNumber = (int32_t)(st.f_fsid ^ (st.f_fsid >> 32));
    if (maximumComponentLength)
        *maximumComponentLength = (uint32_t)st.f_namemax;
    if (fileSystemFlags)
        *fileSystemFlags = 0;
    return 1;
}

int GetDiskFreeSpaceEx(const char *directoryName, uint64_t *freeBytesAvailable,
                       uint64_t *totalNumberOfBytes, uint64_t *totalNumberOfFreeBytes)
{
    struct statvfs st;
    (void)directoryName;
    if (statvfs("/", &st) != 0)
        return 0;
    if (freeBytesAvailable)
        *freeBytesAvailable = (uint64_t)st.f_bavail * st.f_frsize;
    if (totalNumberOfBytes)
        *totalNumberOfBytes = (uint64_t)st.f_blocks * st.f_frsize;
    if (totalNumberOfFreeBytes)
        *totalNumberOfFreeBytes = (uint64_t)st.f_bfree * st.f_frsize;
    return 1;
}
