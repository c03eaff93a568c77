/* Stand-in for the modem lines (DTR, RTS...) of a serial port, for a pseudo-terminal standing in for
   the port (socat PTY): Linux ptys have no modem lines, so TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC fail
   with ENOTTY and Mono's SerialPort refuses to open them. Preloaded (LD_PRELOAD) into the test host,
   it keeps the lines' state of each such terminal and answers those calls; every other call goes to
   the real ioctl. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <unistd.h>
#include <sys/ioctl.h>

#define MAXIMO 4096

static int linhas[MAXIMO];

int ioctl(int fd, unsigned long pedido, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int r;

    va_start(ap, pedido);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (real == NULL)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    r = real(fd, pedido, arg);
    if (r == -1 && errno == ENOTTY && fd >= 0 && fd < MAXIMO && arg != NULL && isatty(fd)
        && (pedido == TIOCMGET || pedido == TIOCMSET || pedido == TIOCMBIS || pedido == TIOCMBIC)) {
        int *valor = arg;
        switch (pedido) {
        case TIOCMGET: *valor = linhas[fd]; break;
        case TIOCMSET: linhas[fd] = *valor; break;
        case TIOCMBIS: linhas[fd] |= *valor; break;
        default: linhas[fd] &= ~*valor; break;
        }
        errno = 0;
        return 0;
    }
    return r;
}
