/*
 * Stand-in for the modem lines of a serial port, preloaded (LD_PRELOAD) into a program that opens one
 * end of a pseudo-terminal pair as its serial port: a pty refuses TIOCMGET, TIOCMSET, TIOCMBIS and
 * TIOCMBIC with ENOTTY, and Mono's SerialPort stops on that. On a pty these calls are answered here:
 * RTS and DTR keep what the program sets (both off when the port opens); CTS, DSR and CD read as
 * asserted, the device at the other end of the null modem being ready. Every other call passes on.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

static int lines[4096];

static int is_pty(int fd)
{
    struct stat st;
    if (fd < 0 || fd >= 4096 || fstat(fd, &st) != 0 || !S_ISCHR(st.st_mode)) return 0;
    return major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int close(int fd)
{
    static int (*real_close)(int);
    if (!real_close) real_close = (int (*)(int))dlsym(RTLD_NEXT, "close");
    if (fd >= 0 && fd < 4096) lines[fd] = 0;
    return real_close(fd);
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC) && is_pty(fd)) {
        int *bits = (int *)arg, mine = TIOCM_RTS | TIOCM_DTR;
        if (request == TIOCMGET) *bits = lines[fd] | TIOCM_CTS | TIOCM_DSR | TIOCM_CAR;
        else if (request == TIOCMSET) lines[fd] = *bits & mine;
        else if (request == TIOCMBIS) lines[fd] |= *bits & mine;
        else lines[fd] &= ~*bits;
        return 0;
    }
    return real_ioctl(fd, request, arg);
}
