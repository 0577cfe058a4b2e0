/*
 * Stand-in for the serial cable to the EltroTec LED checker. In the tests the checker answers on
 * the far end of a pseudo-terminal pair; Mono's SerialPort asks for the modem lines, which a
 * pseudo-terminal does not have. Preloaded (LD_PRELOAD), this lets TIOCMGET, TIOCMSET, TIOCMBIS
 * and TIOCMBIC succeed on a pseudo-terminal when the real call fails there (TIOCMGET reports no
 * line set), and changes nothing else.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*echt)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (echt == NULL)
        echt = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int ret = echt(fd, request, arg);
    int fehler = errno;
    const char *name = ret == -1 ? ttyname(fd) : NULL;
    if (name != NULL && strncmp(name, "/dev/pts/", 9) == 0 &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    errno = fehler;
    return ret;
}
