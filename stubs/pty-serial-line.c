/* Stand-in for a real serial port's hardware, loaded with LD_PRELOAD under the tests and the
 * example. A Linux pseudo-terminal refuses what Mono's SerialPort.Open asks of a real port:
 * the modem-line ioctls TIOCMGET and TIOCMSET (ENOTTY), and parity or 7 data bits in tcsetattr
 * (EINVAL). Here those calls succeed; the line carries whole bytes, so both ends still agree. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result;

    if (!real_ioctl)
        real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}

int tcsetattr(int fd, int actions, const struct termios *settings)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    struct termios plain;
    int result;

    if (!real_tcsetattr)
        real_tcsetattr = dlsym(RTLD_NEXT, "tcsetattr");
    result = real_tcsetattr(fd, actions, settings);
    if (result == -1 && errno == EINVAL) {
        plain = *settings;
        plain.c_cflag &= ~(PARENB | PARODD | CSIZE);
        plain.c_cflag |= CS8;
        result = real_tcsetattr(fd, actions, &plain);
    }
    return result;
}
