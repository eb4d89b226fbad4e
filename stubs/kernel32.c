/* Stand-in for kernel32.dll's IsWow64Process on Linux. The program is built x86, so on a 64-bit
   Windows it runs under WOW64: this reports TRUE when the machine (uname) is 64-bit. */
#include <string.h>
#include <sys/utsname.h>

int IsWow64Process(void *hProcess, int *wow64Process)
{
    struct utsname u;
    (void)hProcess;
    if (uname(&u) != 0)
        return 0;
    *wow64Process = strstr(u.machine, "64") != NULL;
    return 1;
}
