/* Stand-in for the serial port hardware under a pseudo-terminal (stubs/meter). A pty carries the
   bytes of a serial line but has no modem lines and no UART, so the ioctls a serial port answers
   (TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC for DTR/RTS, TIOCGSERIAL/TIOCSSERIAL for a custom baud
   rate such as 19230) fail on it with ENOTTY, and it always keeps 8 data bits and no parity, so
   the C library's tcsetattr reports EINVAL when a call asks for 7 bits or parity and changes
   nothing else; either way Mono's SerialPort.Open gives up. Loaded with LD_PRELOAD in front of
   mono, this library answers for a pseudo-terminal (/dev/pts/N) only: it keeps the modem-line
   bits and the serial settings each descriptor was given and returns them, and it lets such a
   tcsetattr succeed (the kernel has taken the settings a pty can hold). A serial port is opened
   by one program at a time, as on Windows: an open of a pty with O_NOCTTY (how Mono opens a
   port) takes an exclusive flock on it and fails with EBUSY while another holds it. Every other
   call, and every other descriptor, goes to the C library unchanged.
   Build: gcc -shared -fPIC -O2 -o libptyserial.so ptyserial.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <sys/file.h>
#include <stdarg.h>
#include <string.h>
#include <unistd.h>
#include <stdlib.h>
#include <termios.h>
#include <sys/ioctl.h>
#include <linux/serial.h>

#define MAX_FD 4096

static int modem_bits[MAX_FD];
static struct serial_struct serial_info[MAX_FD];
static unsigned char serial_set[MAX_FD];

static int is_pty(int fd)
{
    const char *name;
    if (fd < 0 || fd >= MAX_FD || !isatty(fd))
        return 0;
    name = ttyname(fd);
    return name && strncmp(name, "/dev/pts/", 9) == 0;
}

static int lock_port(int fd, int flags)
{
    if (fd >= 0 && (flags & O_NOCTTY) && is_pty(fd) && flock(fd, LOCK_EX | LOCK_NB) == -1) {
        close(fd);
        errno = EBUSY;
        return -1;
    }
    return fd;
}

int open(const char *path, int flags, ...)
{
    static int (*real_open)(const char *, int, ...);
    mode_t mode = 0;
    va_list ap;

    if (flags & O_CREAT) {
        va_start(ap, flags);
        mode = va_arg(ap, mode_t);
        va_end(ap);
    }
    if (!real_open)
        real_open = (int (*)(const char *, int, ...))dlsym(RTLD_NEXT, "open");
    return lock_port(real_open(path, flags, mode), flags);
}

int open64(const char *path, int flags, ...)
{
    static int (*real_open64)(const char *, int, ...);
    mode_t mode = 0;
    va_list ap;

    if (flags & O_CREAT) {
        va_start(ap, flags);
        mode = va_arg(ap, mode_t);
        va_end(ap);
    }
    if (!real_open64)
        real_open64 = (int (*)(const char *, int, ...))dlsym(RTLD_NEXT, "open64");
    return lock_port(real_open64(path, flags, mode), flags);
}

int tcsetattr(int fd, int optional_actions, const struct termios *termios_p)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    int result;

    if (!real_tcsetattr)
        real_tcsetattr = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");
    result = real_tcsetattr(fd, optional_actions, termios_p);
    if (result == -1 && errno == EINVAL && is_pty(fd))
        return 0;
    return result;
}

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
    if (result != -1 || errno != ENOTTY || !is_pty(fd))
        return result;

    switch (request) {
    case TIOCMGET:
        *(int *)arg = modem_bits[fd];
        return 0;
    case TIOCMSET:
        modem_bits[fd] = *(int *)arg;
        return 0;
    case TIOCMBIS:
        modem_bits[fd] |= *(int *)arg;
        return 0;
    case TIOCMBIC:
        modem_bits[fd] &= ~*(int *)arg;
        return 0;
    case TIOCGSERIAL:
        if (!serial_set[fd]) {
            memset(&serial_info[fd], 0, sizeof serial_info[fd]);
            serial_info[fd].line = fd;
            serial_info[fd].baud_base = 115200;
            serial_set[fd] = 1;
        }
        memcpy(arg, &serial_info[fd], sizeof serial_info[fd]);
        return 0;
    case TIOCSSERIAL:
        memcpy(&serial_info[fd], arg, sizeof serial_info[fd]);
        serial_set[fd] = 1;
        return 0;
    default:
        errno = ENOTTY;
        return -1;
    }
}
