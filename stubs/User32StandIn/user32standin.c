/* Stand-in for the screen calls of user32.dll/gdi32.dll that TORTERIO's HighDPIInfo makes (GetDC,
 * ReleaseDC, GetDeviceCaps for LOGPIXELSX/Y) under Mono on Linux. The screen device context answers
 * with the DPI of this machine's X display (its pixels over its millimetres), 96 without a display.
 * Also the clipboard viewer of ClipboardWatcher (SetClipboardViewer, see below) and uxtheme.dll's
 * SetWindowTheme of TORTERIO's themed tree and list views.
 * Mapped by TORTERIO.dll.config (004_TORTERIO). libX11 and libXfixes are loaded at run time. */
#include <dlfcn.h>
#include <math.h>
#include <poll.h>
#include <pthread.h>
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

/* SetWindowTheme (uxtheme): Mono draws its controls itself, with no visual styles to switch, so a
 * window keeps its drawing and the call succeeds (S_OK) as it does for any window on Windows. */
int SetWindowTheme(void *hwnd, const void *sub_app_name, const void *sub_id_list)
{
    (void)sub_app_name; (void)sub_id_list;
    return hwnd ? 0 : (int)0x80070006; /* E_HANDLE */
}

/* SetClipboardViewer: the registered window gets one WM_DRAWCLIPBOARD per change of the X display's
 * CLIPBOARD selection, as on Windows. XFixes tells each new owner; Mono's Clipboard.SetText clears the
 * selection and takes it once per format, so owner changes that follow each other within 50 ms are one
 * change. The message goes to the window as the ClientMessage that Mono's X11 driver reads as a posted
 * message (atom "_SWF_PostMessageAtom": handle, message, 0, 0). */
#define WM_DRAWCLIPBOARD 0x308
#define CLIENT_MESSAGE 33
#define SELECTION_OWNER_NOTIFY_MASK 1

typedef struct { int type; unsigned long serial; int send_event; void *display; unsigned long window;
                 unsigned long message_type; int format; long l[5]; } client_message;
typedef union { int type; client_message c; long pad[24]; } x_event;

static void *volatile viewer;
static int watching;

static void *watch_clipboard(void *unused)
{
    (void)unused;
    void *x11 = dlopen("libX11.so.6", RTLD_LAZY), *fixes = dlopen("libXfixes.so.3", RTLD_LAZY);
    if (!x11 || !fixes) return NULL;
    void *(*open)(const char *) = (void *(*)(const char *))dlsym(x11, "XOpenDisplay");
    unsigned long (*atom)(void *, const char *, int) = (unsigned long (*)(void *, const char *, int))dlsym(x11, "XInternAtom");
    unsigned long (*root)(void *) = (unsigned long (*)(void *))dlsym(x11, "XDefaultRootWindow");
    int (*next)(void *, x_event *) = (int (*)(void *, x_event *))dlsym(x11, "XNextEvent");
    int (*send)(void *, unsigned long, int, long, x_event *) = (int (*)(void *, unsigned long, int, long, x_event *))dlsym(x11, "XSendEvent");
    int (*flush)(void *) = (int (*)(void *))dlsym(x11, "XFlush");
    int (*pending)(void *) = (int (*)(void *))dlsym(x11, "XPending");
    int (*connection)(void *) = (int (*)(void *))dlsym(x11, "XConnectionNumber");
    int (*query)(void *, int *, int *) = (int (*)(void *, int *, int *))dlsym(fixes, "XFixesQueryExtension");
    void (*select)(void *, unsigned long, unsigned long, unsigned long) = (void (*)(void *, unsigned long, unsigned long, unsigned long))dlsym(fixes, "XFixesSelectSelectionInput");
    int event_base, error_base;
    void *d = (open && atom && root && next && send && flush && pending && connection && query && select) ? open(NULL) : NULL;
    if (!d || !query(d, &event_base, &error_base)) return NULL;
    unsigned long post = atom(d, "_SWF_PostMessageAtom", 0);
    select(d, root(d), atom(d, "CLIPBOARD", 0), SELECTION_OWNER_NOTIFY_MASK);
    struct pollfd quiet = { .fd = connection(d), .events = POLLIN };
    for (x_event e;;) {
        next(d, &e);
        while (pending(d) || poll(&quiet, 1, 50) > 0)
            if (pending(d)) next(d, &e);
        void *hwnd = viewer;
        if (e.type != event_base || !hwnd) continue;
        x_event m = { .c = { .type = CLIENT_MESSAGE, .window = (unsigned long)hwnd, .message_type = post,
                             .format = 32, .l = { (long)hwnd, WM_DRAWCLIPBOARD } } };
        send(d, (unsigned long)hwnd, 0, 0, &m);
        flush(d);
    }
}

void *SetClipboardViewer(void *hwnd)
{
    void *previous = viewer;
    pthread_t watcher;
    viewer = hwnd;
    if (hwnd && !watching) watching = pthread_create(&watcher, NULL, watch_clipboard, NULL) == 0;
    return previous;
}
