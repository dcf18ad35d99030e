/*
 * STAND-IN, not part of the tool: lets Mono's SerialPort open one end of a socat pty pair as if it
 * were a serial port. Mono sets the DTR and RTS lines when it opens a port, and a pty has no modem
 * lines, so the kernel refuses those ioctl calls. Loaded with LD_PRELOAD, this passes every ioctl
 * on, and only when a modem-line call fails with ENOTTY or EINVAL does it report success (with
 * all lines up for a read). Real serial ports answer those calls themselves and are unaffected.
 * Build: gcc -shared -fPIC -o ptyserial.so ptyserial.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *argument;
    int result;

    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    va_start(args, request);
    argument = va_arg(args, void *);
    va_end(args);
    result = real_ioctl(fd, request, argument);
    if (result == -1 && (errno == ENOTTY || errno == EINVAL)) {
        if (request == TIOCMGET) {
            *(int *)argument = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
            return 0;
        }
        if (request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)
            return 0;
    }
    return result;
}
