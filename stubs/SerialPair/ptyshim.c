/*
 * Part of the stand-in for a null-modem cable (see serialpair.sh). Loaded with LD_PRELOAD into a
 * program whose serial port is one end of a pty pair: a pty has no modem lines, and refuses the
 * ioctls that read and set them (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC), which Mono's
 * SerialPort calls when it opens a port. Here those calls succeed on a pty, keeping the lines'
 * state per descriptor; every other call goes to the C library unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

#define MAX_FD 1024
static int lines[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    result = real_ioctl(fd, request, arg);
    if (result == 0 || fd < 0 || fd >= MAX_FD || (errno != ENOTTY && errno != EINVAL))
        return result;

    switch (request) {
    case TIOCMGET: *(int *)arg = lines[fd]; return 0;
    case TIOCMSET: lines[fd] = *(int *)arg; return 0;
    case TIOCMBIS: lines[fd] |= *(int *)arg; return 0;
    case TIOCMBIC: lines[fd] &= ~*(int *)arg; return 0;
    default: return result;
    }
}
