/*
 * Stand-in for the modem lines that a pseudo-terminal lacks. Mono's SerialPort sets DTR and reads
 * the modem lines when it opens a port; on a pseudo-terminal (the socat pair that carries the
 * battery's line here) the kernel refuses those calls with ENOTTY, so Open fails. Preloaded with
 * LD_PRELOAD, this ioctl() answers success for TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC where the
 * device refuses them, and passes every other call on unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    void *arg;
    int rc;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return rc;
}
