/* Stand-in for the screen calls of user32.dll/gdi32.dll that TORTERIO's HighDPIInfo makes (GetDC,
 * ReleaseDC, GetDeviceCaps for LOGPIXELSX/Y) under Mono on Linux. The screen device context answers
 * with the DPI of this machine's X display (its pixels over its millimetres), 96 without a display.
 * Mapped by TORTERIO.dll.config (004_TORTERIO). libX11 is loaded at run time. */
#include <dlfcn.h>
#include <math.h>
#include <stddef.h>

#define LOGPIXELSX 88
#define LOGPIXELSY 90

static int screen;

void *GetDC(void *hwnd) { (void)hwnd; return &screen; }
int ReleaseDC(void *hwnd, void *hdc) { (void)hwnd; return hdc == &screen; }

static int display_dpi(int vertical)
{
    void *x11 = dlopen("libX11.so.6", RTLD_LAZY);
    if (!x11) return 96;
    void *(*open)(const char *) = (void *(*)(const char *))dlsym(x11, "XOpenDisplay");
    int (*close)(void *) = (int (*)(void *))dlsym(x11, "XCloseDisplay");
    int (*def)(void *) = (int (*)(void *))dlsym(x11, "XDefaultScreen");
    int (*px)(void *, int) = (int (*)(void *, int))dlsym(x11, vertical ? "XDisplayHeight" : "XDisplayWidth");
    int (*mm)(void *, int) = (int (*)(void *, int))dlsym(x11, vertical ? "XDisplayHeightMM" : "XDisplayWidthMM");
    int dpi = 96;
    void *d = (open && close && def && px && mm) ? open(NULL) : NULL;
    if (d) {
        int s = def(d), millimetres = mm(d, s);
        if (millimetres > 0) dpi = (int)lround(px(d, s) * 25.4 / millimetres);
        close(d);
    }
    dlclose(x11);
    return dpi;
}

int GetDeviceCaps(void *hdc, int index)
{
    if (hdc != &screen) return 0;
    if (index == LOGPIXELSX) return display_dpi(0);
    if (index == LOGPIXELSY) return display_dpi(1);
    return 0;
}
