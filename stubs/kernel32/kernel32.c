/* Stand-in for kernel32.dll's CloseHandle, which is not on this machine. Built as libkernel32.so,
 * it closes the descriptor that the advapi32 stand-in hands back as a logon token. */
#include <stdint.h>
#include <unistd.h>

int CloseHandle(intptr_t handle)
{
    return close((int)handle) == 0;
}
