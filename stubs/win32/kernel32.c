/* Stand-in for the kernel32.dll calls that IXRORIO.Controls makes (Api32), for Mono on Linux.
 * A process runs under WOW64 only when it is 32-bit on a 64-bit machine. */
#include <stdint.h>
#include <string.h>
#include <sys/utsname.h>

intptr_t GetCurrentProcess(void)
{
    return -1; /* the pseudo handle for the calling process */
}

int32_t IsWow64Process(intptr_t process, int32_t *wow64)
{
    struct utsname u;
    if (uname(&u) != 0)
        return 0;
    *wow64 = sizeof(void *) == 4 && strstr(u.machine, "64") != NULL;
    return 1;
}
