/* Stand-in for the modem-control lines of a real serial port (COM n), for the tests of the
   Sotomaq SS-100 cheque printer. There a socat pseudo-terminal pair stands in for the port, but
   a pty has no modem lines: the kernel answers TIOCMGET/TIOCMSET with ENOTTY, and Mono's
   SerialPort.Open (which always sets DTR) then fails. Preloaded into the test host
   (LD_PRELOAD), this library answers those requests for such a device as a port with a printer
   attached (DSR, CTS and CD on), keeping the DTR/RTS lines the program sets; every other ioctl
   goes to the C library unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>

static int linhas = TIOCM_DSR | TIOCM_CTS | TIOCM_CAR;

int ioctl(int fd, unsigned long pedido, ...)
{
    static int (*original)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int r;

    va_start(ap, pedido);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (original == NULL) original = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    r = original(fd, pedido, arg);
    if (r == -1 && (errno == ENOTTY || errno == EINVAL) && arg != NULL) {
        switch (pedido) {
        case TIOCMGET: *(int *)arg = linhas; return 0;
        case TIOCMSET: linhas = *(int *)arg; return 0;
        case TIOCMBIS: linhas |= *(int *)arg; return 0;
        case TIOCMBIC: linhas &= ~*(int *)arg; return 0;
        }
    }
    return r;
}
