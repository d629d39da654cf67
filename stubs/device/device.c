/* Stand-in for the instrument board's native Windows CE DLLs: the RFM340 hardware DLL
 * (TX25_/TX53_/TXUL_RFM340-DLL.DLL), the WinCE USB device DLLs (TX*WinCEUSBDLL.dll),
 * Ntlmssp.dll and the coredll.dll calls. Mono's <dllmap> in ADP400.exe.config maps every
 * spelling to this library. The USB printer appends what it prints to the file named by
 * ADP400_PRINTER (default /SDMemory/ADP400/printer.out). SetSystemTime sets the board's clock: it keeps
 * the time given as an offset from this machine's clock in /SDMemory/ADP400/clock.offset, which the
 * preloaded ptyshim.c adds to the time functions the program reads. */
#include <errno.h>
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/syscall.h>
#include <time.h>
#include <unistd.h>

/* RFM340 hardware DLL */
int Power_LED(int state) { return 0; }
int BackLight(int value) { return 0; }
int Hardware_Open(void) { return 0; }
int Hardware_Close(void) { return 0; }

static int version3(int *major, int *minor, int *release)
{
    *major = 1; *minor = 0; *release = 0;
    return 0;
}
int Version(int *major, int *minor, int *release) { return version3(major, minor, release); }
int KeyBuild(int *major, int *minor, int *release) { return version3(major, minor, release); }
int OSBuild(int *major, int *minor, int *release) { return version3(major, minor, release); }

/* Returns the number of bytes printed; a zero-length probe returns 0 (printer connected). */
int USB_Printer_Print(int len, const unsigned char *buf)
{
    const char *name = getenv("ADP400_PRINTER");
    FILE *f = fopen(name && *name ? name : "/SDMemory/ADP400/printer.out", "ab");
    if (!f) return -1;
    size_t n = len > 0 ? fwrite(buf, 1, (size_t)len, f) : 0;
    fclose(f);
    return (int)n;
}

/* Ntlmssp.dll */
int NTLMSetUserInfo(const char *user, const char *password) { return 1; }
int NTLMDeleteUser(const char *user) { return 1; }

/* TX*WinCEUSBDLL.dll: no USB device link to a PC, so the port never opens. */
int WUSB_OpenPort(void *devicedata) { return 0; }
int WUSB_Init(void *devicedata) { return 0; }
int WUSB_ReadData(void *devicedata, unsigned char *buf, unsigned int len, unsigned int *read) { *read = 0; return 0; }
int WUSB_WriteData(void *devicedata, unsigned char *buf, unsigned int len, unsigned int *wrote) { *wrote = 0; return 0; }
int WUSB_GetTimeOuts(void *devicedata, void *timeouts) { return 0; }
int WUSB_SetTimeOuts(void *devicedata, void *timeouts) { return 0; }
void WUSB_ClosePort(void *devicedata) { }

/* coredll.dll: CreateProcess starts the image (its "\" path read as "/") with the command line as its one
 * argument, without waiting; nonzero when started, else GetLastError gives the Win32 error. */
extern char **environ;
static int last_error;
int CreateProcess(char *image, char *cmdline, void *pa, void *ta, int inherit, int flags,
                  void *env, void *dir, unsigned char *si, void *pi)
{
    char path[4096];
    snprintf(path, sizeof path, "%s", image);
    for (char *c = path; *c; c++) if (*c == '\\') *c = '/';
    char *argv[] = { path, cmdline && *cmdline ? cmdline : NULL, NULL };
    pid_t pid;
    int err = posix_spawn(&pid, path, NULL, NULL, argv, environ);
    last_error = err == 0 ? 0 : err == ENOENT ? 2 : err == EACCES ? 5 : 31;   /* file not found, access denied, failed */
    return err == 0;
}
int GetLastError(void) { return last_error; }
int keybd_event(unsigned char vk, unsigned char scan, int flags, int extra) { return 1; }
void mouse_event(long flags, long dx, long dy, long buttons, long extra) { }

/* Win32 SYSTEMTIME (UTC); nonzero when the clock was set. */
typedef struct { unsigned short year, month, dayofweek, day, hour, minute, second, milliseconds; } SYSTEMTIME;
unsigned int SetSystemTime(const SYSTEMTIME *st)
{
    if (st->year < 1601 || st->month < 1 || st->month > 12 || st->day < 1 || st->day > 31 ||
        st->hour > 23 || st->minute > 59 || st->second > 59 || st->milliseconds > 999) return 0;
    struct tm tm = { .tm_year = st->year - 1900, .tm_mon = st->month - 1, .tm_mday = st->day,
                     .tm_hour = st->hour, .tm_min = st->minute, .tm_sec = st->second };
    time_t t = timegm(&tm);
    struct timespec now;   /* this machine's clock, past the shim's offset */
    syscall(SYS_clock_gettime, CLOCK_REALTIME, &now);
    long long offset = ((long long)t - now.tv_sec) * 1000000000LL + st->milliseconds * 1000000LL - now.tv_nsec;
    FILE *f = fopen("/SDMemory/ADP400/clock.offset.new", "w");
    if (!f) return 0;
    fprintf(f, "%lld\n", offset);
    if (fclose(f) != 0 || rename("/SDMemory/ADP400/clock.offset.new", "/SDMemory/ADP400/clock.offset") != 0) return 0;
    return 1;
}
