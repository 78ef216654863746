/* Stand-in for a real serial port's driver, preloaded (LD_PRELOAD) under Mono so that SerialPort
 * can open one end of a socat pty pair. On pty slaves only (device majors 136 to 143): the modem
 * line ioctls succeed with no lines set, since a pty has none, and tcsetattr drops PARENB and
 * PARODD, which a pty refuses. Everything else goes to the real calls. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>
#include <termios.h>

static int is_pty(int fd)
{
    struct stat st;
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC) && is_pty(fd)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return real_ioctl(fd, request, arg);
}

int tcsetattr(int fd, int actions, const struct termios *t)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    if (!real_tcsetattr)
        real_tcsetattr = dlsym(RTLD_NEXT, "tcsetattr");
    if (!is_pty(fd))
        return real_tcsetattr(fd, actions, t);
    struct termios copy = *t;
    copy.c_cflag &= ~(PARENB | PARODD);
    return real_tcsetattr(fd, actions, &copy);
}
