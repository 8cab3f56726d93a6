/* Helper for Mono's SerialPort on the module stand-in's pseudo-terminal, loaded with LD_PRELOAD.
 * Build: gcc -shared -fPIC -o stubs/ptyserial/ptyserial.so stubs/ptyserial/ptyserial.c -ldl
 *
 * 1. A pseudo-terminal has no modem lines, so Mono's SerialPort.Open fails on one ("Inappropriate
 *    ioctl for device"). ioctl answers the modem-line requests with success (no lines set) when
 *    the real call fails with ENOTTY.
 * 2. Mono's ReadExisting asks how many bytes are waiting (FIONREAD) and then reads that many after
 *    a poll that waits for ReadTimeout: with nothing waiting it throws TimeoutException (or, with
 *    the default infinite timeout, never returns), where .NET returns "". So after a FIONREAD that
 *    found nothing, the next poll on that descriptor answers at once, unless a write came between. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static volatile char found_empty[4096];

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
    if (request == FIONREAD && result == 0 && fd >= 0 && fd < 4096)
        found_empty[fd] = *(int *)argp == 0;
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)argp = 0;
        errno = 0;
        return 0;
    }
    return result;
}

ssize_t write(int fd, const void *buf, size_t count)
{
    static ssize_t (*real_write)(int, const void *, size_t);
    if (!real_write)
        real_write = (ssize_t (*)(int, const void *, size_t))dlsym(RTLD_NEXT, "write");
    if (fd >= 0 && fd < 4096)
        found_empty[fd] = 0;
    return real_write(fd, buf, count);
}

int poll(struct pollfd *fds, nfds_t nfds, int timeout)
{
    static int (*real_poll)(struct pollfd *, nfds_t, int);
    if (!real_poll)
        real_poll = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (nfds == 1 && fds[0].fd >= 0 && fds[0].fd < 4096 && found_empty[fds[0].fd]) {
        found_empty[fds[0].fd] = 0;
        fds[0].revents = fds[0].events & POLLIN;
        return 1;
    }
    return real_poll(fds, nfds, timeout);
}
