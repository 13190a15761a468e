/* Stand-in for Windows' user32.dll under Mono: the four window calls of MangoRestart
 * (FindWindowA, PostMessageA, ShowWindow, SetWindowTextA), done on the X display that
 * DISPLAY names. Built to libuser32.so beside MangoRestart.exe. */
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>
#include <pthread.h>
#include <string.h>
#include <stdlib.h>

#define WM_CLOSE 0x10
#define SW_HIDE 0
#define SW_SHOW 5

static Display *display;
static int x_failed;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int on_x_error(Display *d, XErrorEvent *e) { (void)d; (void)e; x_failed = 1; return 0; }

/* Takes the lock and opens the display once; returns NULL when there is none. */
static Display *begin(void)
{
    pthread_mutex_lock(&lock);
    if (!display) {
        display = XOpenDisplay(NULL);
        XSetErrorHandler(on_x_error);
    }
    x_failed = 0;
    return display;
}

/* Flushes the requests, waits for their errors and drops the lock; 0 when X refused one. */
static int end(int result)
{
    if (display) XSync(display, False);
    if (x_failed) result = 0;
    pthread_mutex_unlock(&lock);
    return result;
}

static int has_title(Window w, const char *title)
{
    Atom type, utf8 = XInternAtom(display, "UTF8_STRING", False);
    int format, lines, same = 0;
    unsigned long count, rest;
    unsigned char *name = NULL;
    XTextProperty text;
    char **list = NULL;

    if (XGetWindowProperty(display, w, XInternAtom(display, "_NET_WM_NAME", False), 0, 1024, False,
                           utf8, &type, &format, &count, &rest, &name) == Success && name) {
        same = strcmp((char *)name, title) == 0;
        XFree(name);
    }
    /* WM_NAME may be STRING or COMPOUND_TEXT; Xlib turns either into UTF-8. */
    if (!same && XGetWMName(display, w, &text)) {
        if (Xutf8TextPropertyToTextList(display, &text, &list, &lines) >= Success && list) {
            same = lines > 0 && strcmp(list[0], title) == 0;
            XFreeStringList(list);
        }
        XFree(text.value);
    }
    return same;
}

static Window find_in(Window parent, const char *title)
{
    Window root, up, *children = NULL, found = 0;
    unsigned int count, i;

    if (!XQueryTree(display, parent, &root, &up, &children, &count)) return 0;
    for (i = 0; i < count && !found; i++)
        found = has_title(children[i], title) ? children[i] : find_in(children[i], title);
    if (children) XFree(children);
    return found;
}

int FindWindowA(const char *class_name, const char *title)
{
    (void)class_name;
    if (!begin() || !title) return end(0);
    return end((int)find_in(DefaultRootWindow(display), title));
}

/* WM_CLOSE is asked of the window as a window manager asks it: WM_DELETE_WINDOW. */
int PostMessageA(int hwnd, unsigned short msg, int wparam, int lparam)
{
    XEvent e;
    (void)wparam; (void)lparam;
    if (!begin() || !hwnd || msg != WM_CLOSE) return end(0);
    memset(&e, 0, sizeof e);
    e.xclient.type = ClientMessage;
    e.xclient.window = (Window)hwnd;
    e.xclient.message_type = XInternAtom(display, "WM_PROTOCOLS", False);
    e.xclient.format = 32;
    e.xclient.data.l[0] = XInternAtom(display, "WM_DELETE_WINDOW", False);
    e.xclient.data.l[1] = CurrentTime;
    XSendEvent(display, (Window)hwnd, False, NoEventMask, &e);
    return end(1);
}

int ShowWindow(int hwnd, short cmd)
{
    if (!begin() || !hwnd) return end(0);
    if (cmd == SW_HIDE) XUnmapWindow(display, (Window)hwnd);
    else if (cmd == SW_SHOW) XMapWindow(display, (Window)hwnd);
    return end(1);
}

int SetWindowTextA(int hwnd, const char *text)
{
    if (!begin() || !hwnd || !text) return end(0);
    XStoreName(display, (Window)hwnd, text);
    XChangeProperty(display, (Window)hwnd, XInternAtom(display, "_NET_WM_NAME", False),
                    XInternAtom(display, "UTF8_STRING", False), 8, PropModeReplace,
                    (const unsigned char *)text, (int)strlen(text));
    return end(1);
}
