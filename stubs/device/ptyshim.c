/* Loaded with LD_PRELOAD, three stand-ins for what Windows CE gave the program and Mono 6.8 doesn't:
 * - a serial port driver's modem-line ioctls on a pseudo-terminal: Mono's SerialPort fails to open
 *   a pty because TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC return ENOTTY; answered as success (DSR, CTS
 *   and CD set);
 * - a window's graphics covering the instrument's whole 480x272 screen: the forms make their
 *   Graphics (CreateGraphics) before they get their size, and Mono's libgdiplus fixes the cairo
 *   surface at the window's size then (300x300), so later drawing right of x = 300 was lost;
 * - the board's real-time clock: SetSystemTime (device.c) keeps the time it is given as an offset from
 *   this machine's clock in the app folder (CLOCK_OFFSET, nanoseconds); the time functions Mono reads
 *   (gettimeofday for DateTime.UtcNow and Now, clock_gettime's real-time clocks, time) add it, and read
 *   it again whenever the file changes. This machine's clock is never set. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdio.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <time.h>

#define CLOCK_OFFSET "/SDMemory/ADP400/clock.offset"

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

static long long clock_offset(void)
{
    static long long offset;
    static struct timespec read_at;   /* the file read last: its change time and inode */
    static ino_t read_ino;
    struct stat st;
    if (stat(CLOCK_OFFSET, &st) != 0) {
        offset = 0;
        read_ino = 0;
    } else if (st.st_ino != read_ino || st.st_ctim.tv_sec != read_at.tv_sec || st.st_ctim.tv_nsec != read_at.tv_nsec) {
        FILE *f = fopen(CLOCK_OFFSET, "r");
        long long v = 0;
        if (f) {
            if (fscanf(f, "%lld", &v) != 1) v = 0;
            fclose(f);
        }
        offset = v;
        read_at = st.st_ctim;
        read_ino = st.st_ino;
    }
    return offset;
}

int gettimeofday(struct timeval *tv, void *tz)
{
    static int (*real)(struct timeval *, void *);
    if (!real) real = (int (*)(struct timeval *, void *))dlsym(RTLD_NEXT, "gettimeofday");
    int r = real(tv, tz);
    if (r == 0) {
        long long us = tv->tv_sec * 1000000LL + tv->tv_usec + clock_offset() / 1000;
        tv->tv_sec = us / 1000000;
        tv->tv_usec = us % 1000000;
        if (tv->tv_usec < 0) { tv->tv_usec += 1000000; tv->tv_sec--; }
    }
    return r;
}

int clock_gettime(clockid_t id, struct timespec *ts)
{
    static int (*real)(clockid_t, struct timespec *);
    if (!real) real = (int (*)(clockid_t, struct timespec *))dlsym(RTLD_NEXT, "clock_gettime");
    int r = real(id, ts);
    if (r == 0 && (id == CLOCK_REALTIME || id == CLOCK_REALTIME_COARSE)) {
        long long ns = ts->tv_nsec + clock_offset();
        ts->tv_sec += ns / 1000000000LL;
        ts->tv_nsec = ns % 1000000000LL;
        if (ts->tv_nsec < 0) { ts->tv_nsec += 1000000000LL; ts->tv_sec--; }
    }
    return r;
}

time_t time(time_t *t)
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    if (t) *t = ts.tv_sec;
    return ts.tv_sec;
}
