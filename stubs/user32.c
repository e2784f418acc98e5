/* Stand-in for Windows' user32.dll over X11: the members that KHDWindow calls, with X
 * window ids as window handles. Built to libuser32.so; needs an X display (Xvfb). */
#include <stdint.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>

typedef int (*WNDENUMPROC)(int hwnd, int lParam);

/* Windows can vanish between two calls: their X errors are ignored, not fatal. */
static int ignore_error(Display *d, XErrorEvent *e)
{
    (void)d;
    (void)e;
    return 0;
}

static Display *display(void)
{
    static Display *d;
    if (!d) {
        d = XOpenDisplay(NULL);
        XSetErrorHandler(ignore_error);
    }
    return d;
}

/* The child of parent (the root window for 0) after next_child, or the first one for 0;
 * 0 after the last. KHDWindow passes no class or window name, so these are not matched. */
intptr_t FindWindowEx(intptr_t parent, intptr_t next_child, const char *class_name,
                      const char *window_name)
{
    Display *d = display();
    Window root, up, *children = NULL;
    unsigned int count, i;
    intptr_t found = 0;
    (void)class_name;
    (void)window_name;

    if (!d || !XQueryTree(d, parent ? (Window)parent : DefaultRootWindow(d), &root, &up,
                          &children, &count))
        return 0;
    for (i = 0; i < count; i++) {
        if (!next_child) {
            found = (intptr_t)children[i];
            break;
        }
        if ((intptr_t)children[i] == next_child)
            next_child = 0;
    }
    if (children)
        XFree(children);
    return found;
}

/* The window's WM_NAME into text, at most len - 1 characters and a NUL; the count copied. */
int GetWindowTextW(intptr_t hwnd, char *text, int len)
{
    Display *d = display();
    char *name = NULL;
    int n = 0;

    if (len <= 0)
        return 0;
    if (d && XFetchName(d, (Window)hwnd, &name) && name) {
        n = (int)strlen(name);
        if (n > len - 1)
            n = len - 1;
        memcpy(text, name, n);
        XFree(name);
    }
    text[n] = '\0';
    return n;
}

/* The window's _NET_WM_PID into pid; returns 0, with pid 0, when the window has none. */
int GetWindowThreadProcessId(intptr_t hwnd, intptr_t *pid)
{
    Display *d = display();
    Atom type;
    int format;
    unsigned long items, after;
    unsigned char *data = NULL;

    *pid = 0;
    if (d && XGetWindowProperty(d, (Window)hwnd, XInternAtom(d, "_NET_WM_PID", False), 0, 1,
                                False, XA_CARDINAL, &type, &format, &items, &after,
                                &data) == Success && data) {
        if (items == 1)
            *pid = (intptr_t)*(unsigned long *)data;
        XFree(data);
    }
    return *pid != 0;
}

/* Calls callback for every descendant of parent, depth first; 0 once the callback stopped. */
int EnumChildWindows(int parent, WNDENUMPROC callback, int lParam)
{
    Display *d = display();
    Window root, up, *children = NULL;
    unsigned int count, i;
    int go_on = 1;

    if (d && XQueryTree(d, (Window)parent, &root, &up, &children, &count)) {
        for (i = 0; i < count && go_on; i++)
            go_on = callback((int)children[i], lParam) &&
                    EnumChildWindows((int)children[i], callback, lParam);
        if (children)
            XFree(children);
    }
    return go_on;
}
