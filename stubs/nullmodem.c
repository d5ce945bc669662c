/* Stand-in for a null-modem cable's control lines on a pseudo-terminal: a pty has no modem
 * lines and refuses parity, so Mono's SerialPort cannot open one. Loaded with LD_PRELOAD, this
 * answers the modem-line ioctls with success (all lines 0) where the kernel says ENOTTY, and
 * retries a tcsetattr refused with EINVAL without PARENB/PARODD.
 * Build: gcc -shared -fPIC -o bin/libnullmodem.so nullmodem.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <termios.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl) real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    int r = real_ioctl(fd, request, arg);
    if (r == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET ||
                                       request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg) *(int *)arg = 0;
        return 0;
    }
    return r;
}

int tcsetattr(int fd, int actions, const struct termios *t)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    if (!real_tcsetattr) real_tcsetattr = dlsym(RTLD_NEXT, "tcsetattr");
    int r = real_tcsetattr(fd, actions, t);
    if (r == -1 && errno == EINVAL && t && (t->c_cflag & (PARENB | PARODD))) {
        struct termios plain = *t;
        plain.c_cflag &= ~(PARENB | PARODD);
        r = real_tcsetattr(fd, actions, &plain);
    }
    return r;
}
