/* Stands in for the modem-control lines of a real serial port.
 * Mono's SerialPort reads and sets DTR/RTS/CTS... with TIOCMGET, TIOCMBIS, TIOCMBIC (and TIOCMSET,
 * which Mono 6.8 uses); a pseudo terminal (the socat pty pair the DalmeLix reader stand-in talks
 * over) has no modem lines and fails these calls, so SerialPort.Open fails. Loaded with LD_PRELOAD,
 * this makes those requests succeed on a tty where they failed (TIOCMGET reports DSR, CTS, CD, DTR
 * and RTS up); every other call is passed on unchanged.
 * Build: gcc -shared -fPIC -O2 -o ptyshim.so ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

typedef int (*ioctl_fn)(int, unsigned long, ...);

static ioctl_fn real_ioctl;

__attribute__((constructor)) static void find_real_ioctl(void)
{
    real_ioctl = (ioctl_fn)dlsym(RTLD_NEXT, "ioctl");
}

int ioctl(int fd, unsigned long request, ...)
{
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    rc = real_ioctl(fd, request, arg);
    if (rc == -1 && (request == TIOCMBIS || request == TIOCMBIC || request == TIOCMSET || request == TIOCMGET)
        && isatty(fd)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD | TIOCM_DTR | TIOCM_RTS;
        errno = 0;
        return 0;
    }
    return rc;
}
