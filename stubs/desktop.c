/* Plain stand-in for the suite's desktop program, a host not rebuilt here: an X window
 * titled by the first argument with a child window titled by each further one, all with
 * _NET_WM_PID. Once they are mapped it prints "id title" for each and stays up until killed.
 * Usage: desktop TITLE [CHILD_TITLE...] */
#include <stdio.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>

int main(int argc, char **argv)
{
    Display *d = XOpenDisplay(NULL);
    Window windows[64];
    unsigned long pid = (unsigned long)getpid();
    int i, count = argc - 1, mapped = 0;
    XEvent event;

    if (!d || count < 1 || count > 64) {
        fprintf(stderr, "usage: desktop TITLE [CHILD_TITLE...] (with an X display)\n");
        return 2;
    }
    for (i = 0; i < count; i++) {
        windows[i] = XCreateSimpleWindow(d, i ? windows[0] : DefaultRootWindow(d), 0,
                                         i * 20, 200, i ? 20 : 200, 0, 0, 0);
        XStoreName(d, windows[i], argv[i + 1]);
        XChangeProperty(d, windows[i], XInternAtom(d, "_NET_WM_PID", False), XA_CARDINAL, 32,
                        PropModeReplace, (unsigned char *)&pid, 1);
        XSelectInput(d, windows[i], StructureNotifyMask);
        XMapWindow(d, windows[i]);
    }
    while (mapped < count) {
        XNextEvent(d, &event);
        if (event.type == MapNotify)
            mapped++;
    }
    for (i = 0; i < count; i++)
        printf("%lu %s\n", windows[i], argv[i + 1]);
    fflush(stdout);
    for (;;)
        XNextEvent(d, &event);
}
