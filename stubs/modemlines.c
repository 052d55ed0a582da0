/*
 * Stand-in for the modem-control lines of a serial port, for running the program against the
 * unit's stand-in (UnitStandIn.vb) on a pseudo-terminal. It is the one part that can't be Visual
 * Basic: it is loaded with LD_PRELOAD into the program's process.
 *
 * Mono's SerialPort.Open sets RTS and DTR through TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC, which
 * a pseudo-terminal refuses with ENOTTY. Where it does, these four requests succeed here instead
 * (TIOCMGET reports no line set); every other call is passed through unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (real_ioctl == NULL)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
