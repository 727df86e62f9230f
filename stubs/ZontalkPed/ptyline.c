/* STAND-IN modem-control lines for the terminal stand-in's pty (see zontalk_ped.py). Mono's
   SerialPort sets DTR and RTS when it opens a port, which a pty refuses (ENOTTY). Preloaded into
   the Zontalk client, this answers those requests on a pty as a serial line with no modem would.
   Build: gcc -shared -fPIC -o /tmp/ptyline.so stubs/ZontalkPed/ptyline.c -ldl
   Use:   LD_PRELOAD=/tmp/ptyline.so mono ZontalkClient.exe */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real(fd, request, arg);
    if (result == -1 && (errno == ENOTTY || errno == EINVAL) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        return 0;
    }
    return result;
}
