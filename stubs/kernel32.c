/* Stand-in for Windows' kernel32.dll: GetDiskFreeSpaceExA as clsUtils declares it, answered
   from the file system that holds the path. Built as libkernel32.so by stubs/setup.sh. */
#include <stddef.h>
#include <stdint.h>
#include <sys/statvfs.h>

int GetDiskFreeSpaceExA(const char *path, int64_t *freeToCaller, int64_t *total, int64_t *totalFree)
{
    struct statvfs st;
    if (path == NULL || statvfs(path, &st) != 0)
        return 0;
    *freeToCaller = (int64_t)st.f_bavail * st.f_frsize;
    *total = (int64_t)st.f_blocks * st.f_frsize;
    *totalFree = (int64_t)st.f_bfree * st.f_frsize;
    return 1;
}
