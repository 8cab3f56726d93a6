/* STAND-IN helper: a pseudo-terminal has no modem lines, so Mono's SerialPort.Open fails on one
 * ("Inappropriate ioctl for device"). Loaded with LD_PRELOAD, this wraps ioctl and answers the
 * modem-line requests with success (no lines set) when the real call fails with ENOTTY, so that
 * the port opens on the module stand-in's pseudo-terminal.
 * Build: gcc -shared -fPIC -o stubs/ptyserial/ptyserial.so stubs/ptyserial/ptyserial.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    void *argp;
    int result;

    va_start(args, request);
    argp = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, argp);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)argp = 0;
        errno = 0;
        return 0;
    }
    return result;
}
