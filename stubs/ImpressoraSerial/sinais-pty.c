/* Stand-in for the modem lines (DTR/RTS) of a serial port on a pseudo-terminal: Mono's SerialPort
 * sets them when it opens the port, and a pty answers ENOTTY. Preloaded into the program, this
 * answers those four requests as a port would; every other ioctl goes to the C library. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long pedido, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, pedido);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int r = real(fd, pedido, arg);
    if (r == -1 && errno == ENOTTY &&
        (pedido == TIOCMGET || pedido == TIOCMSET || pedido == TIOCMBIS || pedido == TIOCMBIC)) {
        if (pedido == TIOCMGET && arg)
            *(int *)arg = 0;
        return 0;
    }
    return r;
}
