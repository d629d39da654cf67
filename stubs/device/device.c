/* Stand-in for the instrument board's native Windows CE DLLs: the RFM340 hardware DLL
 * (TX25_/TX53_/TXUL_RFM340-DLL.DLL), the WinCE USB device DLLs (TX*WinCEUSBDLL.dll),
 * Ntlmssp.dll and the coredll.dll calls. Mono's <dllmap> in ADP400.exe.config maps every
 * spelling to this library. The USB printer appends what it prints to the file named by
 * ADP400_PRINTER (default /SDMemory/ADP400/printer.out). */
#include <stdio.h>
#include <stdlib.h>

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

/* coredll.dll: no programs are started and the clock is left alone. */
int CreateProcess(char *image, char *cmdline, void *pa, void *ta, int inherit, int flags,
                  void *env, void *dir, unsigned char *si, void *pi) { return 0; }
int GetLastError(void) { return 2; }
int keybd_event(unsigned char vk, unsigned char scan, int flags, int extra) { return 1; }
void mouse_event(long flags, long dx, long dy, long buttons, long extra) { }
unsigned int SetSystemTime(void *systemtime) { return 0; }
