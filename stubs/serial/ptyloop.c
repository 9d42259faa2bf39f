/* Stand-in for a serial device with a loopback plug. Loaded with LD_PRELOAD into a program that
 * uses a pseudo terminal made by `socat PTY,link=<path>,raw,echo=0 PIPE` (which echoes what is
 * written), it answers the modem-line ioctls that a pty refuses with ENOTTY as a plug wired DTR to
 * DSR and CD, RTS to CTS. Every other call, and every call that the device answers, is left alone. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>

#define MAX_FD 4096
static int lines[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    int *bits, rc;

    va_start(ap, request);
    bits = va_arg(ap, int *);
    va_end(ap);
    if (real_ioctl == NULL)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, bits);
    if (rc == 0 || errno != ENOTTY || fd < 0 || fd >= MAX_FD)
        return rc;
    switch (request) {
    case TIOCMSET:
        lines[fd] = *bits;
        return 0;
    case TIOCMBIS:
        lines[fd] |= *bits;
        return 0;
    case TIOCMBIC:
        lines[fd] &= ~*bits;
        return 0;
    case TIOCMGET:
        *bits = lines[fd];
        if (lines[fd] & TIOCM_DTR)
            *bits |= TIOCM_DSR | TIOCM_CD;
        if (lines[fd] & TIOCM_RTS)
            *bits |= TIOCM_CTS;
        return 0;
    }
    return rc;
}
