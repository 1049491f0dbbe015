/* libuser32.so: stand-in for the Windows window-manager functions (user32) that this project calls,
   answering from the X server, for running/testing under Mono (Xvfb, no window manager).
   An HWND is an X window id. Mono's WinForms gives every form and control its own X window named
   with its Text (_NET_WM_NAME, UTF-8): a form is a child of the root window, its controls sit under
   an unnamed client window. Only mapped windows count, as hidden and closed forms are unmapped.
   Build: gcc -shared -fPIC -o stubs/native/bin/libuser32.so stubs/native/user32.c -lX11 -lXtst */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/extensions/XTest.h>
#include <stdint.h>

typedef int (*WNDENUMPROC)(void *hWnd, intptr_t lParam);
static Display *dpy;
static int depth;
static int (*prev)(Display *, XErrorEvent *);
static int ignore(Display *d, XErrorEvent *e) { return 0; }

/* Windows vanish while we look at them: their errors are ignored during our calls (nested ones too,
   as the enumeration callbacks call back in), and Mono's own handler is put back afterwards. */
static int begin(void) {
    if (!dpy && !(dpy = XOpenDisplay(NULL))) return 0;
    if (!depth++) prev = XSetErrorHandler(ignore);
    return 1;
}
static void end(void) { if (!--depth) { XSync(dpy, False); XSetErrorHandler(prev); } }

static int mapped(Window w) {
    XWindowAttributes a;
    return XGetWindowAttributes(dpy, w, &a) && a.map_state != IsUnmapped;
}

/* UTF-8 to UTF-16 with a terminating 0, at most max units in all; returns the length. */
static int u16(const unsigned char *p, uint16_t *buf, int max) {
    int len = 0;
    if (max <= 0) return 0;
    while (p && *p) {
        uint32_t c = *p++;
        int k = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (k) c &= 0x3F >> k;
        while (k-- > 0 && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 0x3F);
        if (len + 1 + (c >= 0x10000) >= max) break;
        if (c >= 0x10000) { c -= 0x10000; buf[len++] = 0xD800 | c >> 10; c = 0xDC00 | (c & 0x3FF); }
        buf[len++] = c;
    }
    buf[len] = 0;
    return len;
}

static int text(Window w, uint16_t *buf, int max) {
    Atom type; int fmt, len; unsigned long n, rest; unsigned char *s = NULL;
    if (XGetWindowProperty(dpy, w, XInternAtom(dpy, "_NET_WM_NAME", False), 0, 4096, False,
                           AnyPropertyType, &type, &fmt, &n, &rest, &s) != Success || !s)
        XFetchName(dpy, w, (char **)&s);
    len = u16(s, buf, max);
    if (s) XFree(s);
    return len;
}

/* Mono's WinForms sets no WM_CLASS on its windows, so a window without one is taken for a WinForms
   window and given the class name Windows gives WinForms forms; others answer their WM_CLASS class. */
static int cls(Window w, uint16_t *buf, int max) {
    XClassHint h = {0};
    int len = u16((const unsigned char *)(XGetClassHint(dpy, w, &h) && h.res_class ? h.res_class
                  : "WindowsForms10.Window.8.app.0.mono"), buf, max);
    if (h.res_name) XFree(h.res_name);
    if (h.res_class) XFree(h.res_class);
    return len;
}

static int eq(const uint16_t *a, const uint16_t *b) {
    while (*a && *a == *b) a++, b++;
    return *a == *b;
}

/* Calls f for each mapped child of w, top of the stack first, and for their descendants when deep;
   returns 0 once f has asked to stop. */
static int walk(Window w, int deep, WNDENUMPROC f, intptr_t l) {
    Window r, p, *c = NULL; unsigned int n, i; int go = 1;
    if (!XQueryTree(dpy, w, &r, &p, &c, &n)) return 1;
    for (i = n; go && i-- > 0;)
        if (mapped(c[i]) && (go = f((void *)c[i], l)) && deep) go = walk(c[i], 1, f, l);
    if (c) XFree(c);
    return go;
}

int EnumWindows(WNDENUMPROC f, intptr_t l) {
    if (!begin()) return 0;
    walk(DefaultRootWindow(dpy), 0, f, l);
    end();
    return 1;
}

int EnumChildWindows(void *hWnd, WNDENUMPROC f, intptr_t l) {
    if (!begin()) return 0;
    walk((Window)hWnd, 1, f, l);
    end();
    return 1;
}

int GetWindowTextW(void *hWnd, uint16_t *buf, int max) {
    int len = 0;
    if (begin()) { len = text((Window)hWnd, buf, max); end(); }
    return len;
}

int GetClassNameW(void *hWnd, uint16_t *buf, int max) {
    int len = 0;
    if (begin()) { len = cls((Window)hWnd, buf, max); end(); }
    return len;
}

/* The first mapped top-level window with that class and text (either may be NULL: any). */
void *FindWindowW(const uint16_t *className, const uint16_t *windowName) {
    Window r, p, *c = NULL, found = 0; unsigned int n, i; uint16_t s[1024];
    if (!begin()) return 0;
    if (XQueryTree(dpy, DefaultRootWindow(dpy), &r, &p, &c, &n))
        for (i = n; !found && i-- > 0;)
            if (mapped(c[i]) && (!windowName || (text(c[i], s, 1024), eq(s, windowName)))
                && (!className || (cls(c[i], s, 1024), eq(s, className)))) found = c[i];
    if (c) XFree(c);
    end();
    return (void *)found;
}

/* BM_CLICK only: raises the window's form and makes a real press and release of the left button on
   the window's centre, so the button's own Click runs in its program. */
intptr_t SendMessageW(void *hWnd, unsigned int msg, intptr_t wParam, intptr_t lParam) {
    Window w = (Window)hWnd, top = w, r, p, *c, child; unsigned int n; int x, y; XWindowAttributes a;
    if (msg != 0xF5 || !begin()) return 0;
    while (XQueryTree(dpy, top, &r, &p, &c, &n)) {
        if (c) XFree(c);
        if (!p || p == r) break;
        top = p;
    }
    XRaiseWindow(dpy, top);
    if (XGetWindowAttributes(dpy, w, &a) && XTranslateCoordinates(dpy, w, a.root, a.width / 2, a.height / 2, &x, &y, &child)) {
        XTestFakeMotionEvent(dpy, -1, x, y, CurrentTime);
        XTestFakeButtonEvent(dpy, 1, True, CurrentTime);
        XTestFakeButtonEvent(dpy, 1, False, CurrentTime);
    }
    end();
    return 0;
}

/* No system menu under Xvfb without a window manager: the window stands for its menu, and taking
   Close off it succeeds. */
void *GetSystemMenu(void *hWnd, int bRevert) { return hWnd; }
int RemoveMenu(void *hMenu, int position, int flags) { return 1; }
