/*
 * Stand-in for the one Windows kernel32 call that the editor plug-in (002_PluralEyesVegas9,
 * NativeMethods.IsWow64Process) makes, which Mono does not answer. Built with gcc as
 * libkernel32.so beside the plug-in. Like the real call it answers whether this process is a
 * 32-bit one on a 64-bit system, and returns nonzero for success.
 */
#include <string.h>
#include <sys/utsname.h>

int IsWow64Process(void *process, int *wow64)
{
    struct utsname u;
    (void)process;
    *wow64 = sizeof(void *) == 4 && uname(&u) == 0 && strstr(u.machine, "64") != NULL;
    return 1;
}
