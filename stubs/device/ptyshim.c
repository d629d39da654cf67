/* Loaded with LD_PRELOAD, two stand-ins for what Windows CE gave the program and Mono 6.8 doesn't:
 * - a serial port driver's modem-line ioctls on a pseudo-terminal: Mono's SerialPort fails to open
 *   a pty because TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC return ENOTTY; answered as success (DSR, CTS
 *   and CD set);
 * - a window's graphics covering the instrument's whole 480x272 screen: the forms make their
 *   Graphics (CreateGraphics) before they get their size, and Mono's libgdiplus fixes the cairo
 *   surface at the window's size then (300x300), so later drawing right of x = 300 was lost. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long req, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, req);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int r = real(fd, req, arg);
    if (r == -1 && (errno == ENOTTY || errno == EINVAL) &&
        (req == TIOCMGET || req == TIOCMSET || req == TIOCMBIS || req == TIOCMBIC)) {
        if (req == TIOCMGET && arg) *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        errno = 0;
        return 0;
    }
    return r;
}

void *cairo_xlib_surface_create(void *dpy, unsigned long drawable, void *visual, int width, int height)
{
    static void *(*real)(void *, unsigned long, void *, int, int);
    if (!real) real = (void *(*)(void *, unsigned long, void *, int, int))dlsym(RTLD_NEXT, "cairo_xlib_surface_create");
    return real(dpy, drawable, visual, width < 480 ? 480 : width, height < 272 ? 272 : height);
}
