/* Stand-in for a serial port's modem lines on a pseudo-terminal.
 * Mono's SerialPort.Open sets DTR/RTS through the modem-line ioctls, which a pty refuses with
 * ENOTTY. Loaded with LD_PRELOAD, this answers exactly TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC
 * with success (TIOCMGET reading 0) when the real call fails with ENOTTY; every other call is
 * passed on unchanged.
 * Build: gcc -shared -fPIC -o stubs/ptylines/ptylines.so stubs/ptylines/ptylines.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int r;

    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    r = real_ioctl(fd, request, arg);
    if (r == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = 0;
        errno = 0;
        return 0;
    }
    return r;
}
