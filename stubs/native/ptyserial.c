/* Stand-in for a serial port's modem lines on a pseudo-terminal. The stand-in devices are reached through
   ptys made by socat; a pty has no DTR/RTS/CTS lines, and Mono's SerialPort fails to open it when it sets
   them. Loaded with LD_PRELOAD=bin/libptyserial.so, this lets the modem-line requests on a pty succeed
   (lines read as all low), lets a rate that needs a custom divisor (2,000,000 baud) be set on a pty, and passes
   every other ioctl on unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <linux/serial.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, void *);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int result = real(fd, request, arg);
    if (result < 0 && (errno == ENOTTY || errno == EINVAL) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg) *(int *)arg = 0;
        return 0;
    }
    if (result < 0 && (errno == ENOTTY || errno == EINVAL) && (request == TIOCGSERIAL || request == TIOCSSERIAL)) {
        if (request == TIOCGSERIAL && arg) memset(arg, 0, sizeof(struct serial_struct));
        return 0;
    }
    return result;
}
