/*
 * Stand-in for a real serial line's modem lines: an LD_PRELOAD library for Mono's SerialPort.
 * A pseudo-terminal has no modem lines, so the modem-line ioctls fail with ENOTTY and
 * SerialPort.Open gives up. Where the real ioctl says ENOTTY, this answers TIOCMGET (all lines 0),
 * TIOCMSET, TIOCMBIS and TIOCMBIC with success; everything else goes to the real ioctl.
 * Build: gcc -shared -fPIC -o stubs/libptyshim.so stubs/ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *argument = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, argument);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)argument = 0;
        return 0;
    }
    return result;
}
