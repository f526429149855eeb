/* Stand-in for a USB serial adaptor's modem lines, preloaded into mono with LD_PRELOAD.
 * Mono's SerialPort.Open sets DTR and RTS through ioctl TIOCMGET and TIOCMSET, which a
 * pseudo-terminal (the stand-in terminal of stubs/IrisTerminal) refuses with ENOTTY. Only then
 * does this answer as a line with no modem signals set; every other call passes through. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    void *argument;
    int result;

    va_start(args, request);
    argument = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, argument);
    if (result == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET)) {
        if (request == TIOCMGET)
            *(int *)argument = 0;
        return 0;
    }
    return result;
}
