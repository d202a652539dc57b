/* Stand-in for the modem lines of a serial port, preloaded (LD_PRELOAD) into Mono. A
 * pseudo-terminal has no modem lines and refuses their ioctls, which Mono's SerialPort makes to
 * set DTR and RTS when it opens a port. On a pseudo-terminal, and nowhere else, those ioctls
 * succeed here; TIOCMGET reports the carrier while the other end of the link is open. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    struct stat st;
    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)
        && fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143) {
        if (request == TIOCMGET) {
            struct pollfd link = { fd, 0, 0 };
            *(int *)arg = poll(&link, 1, 0) == 1 && (link.revents & POLLHUP) ? 0 : TIOCM_CAR | TIOCM_DSR | TIOCM_CTS;
        }
        return 0;
    }
    if (!real_ioctl)
        real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    return real_ioctl(fd, request, arg);
}
