/* Stand-in for the Windows user32 and kernel32 calls that Module1 makes: they work on the
   windows of the X server in DISPLAY. A window handle is an X window id, and the Z-order is
   the stacking order of the root window's children. */
#include <string.h>
#include <X11/Xlib.h>

static int ignore_error(Display *d, XErrorEvent *e) { return 0; }

static Display *display(void)
{
    static Display *d;
    if (!d && (d = XOpenDisplay(NULL)))
        XSetErrorHandler(ignore_error);
    return d;
}

/* The root's children, from the bottom of the stack to the top. */
static unsigned int children(Display *d, Window **list)
{
    Window root, parent;
    unsigned int n = 0;
    *list = NULL;
    XQueryTree(d, DefaultRootWindow(d), &root, &parent, list, &n);
    return n;
}

unsigned short GlobalFindAtomA(const char *name)
{
    Display *d = display();
    return d ? XInternAtom(d, name, True) : 0;
}

unsigned int GetForegroundWindow(void)
{
    Display *d = display();
    Window *list, found = 0;
    XWindowAttributes a;
    if (!d)
        return 0;
    for (unsigned int i = children(d, &list); i-- > 0 && !found;)
        if (XGetWindowAttributes(d, list[i], &a) && a.map_state != IsUnmapped)
            found = list[i];
    if (list)
        XFree(list);
    return found;
}

unsigned int GetWindow(unsigned int h, int cmd)
{
    Display *d = display();
    Window *list, found = 0;
    if (!d || cmd != 2) /* GW_HWNDNEXT: the window just below */
        return 0;
    for (unsigned int i = children(d, &list); i-- > 1;)
        if (list[i] == h)
            found = list[i - 1];
    if (list)
        XFree(list);
    return found;
}

int GetWindowTextA(unsigned int h, char *buffer, int size)
{
    Display *d = display();
    char *name = NULL;
    int n = 0;
    if (size <= 0)
        return 0;
    if (d && XFetchName(d, h, &name) && name) {
        n = strlen(name);
        if (n > size - 1)
            n = size - 1;
        memcpy(buffer, name, n);
        XFree(name);
    }
    buffer[n] = 0;
    return n;
}

int IsIconic(unsigned int h)
{
    Display *d = display();
    Atom type;
    int format, iconic = 0;
    unsigned long count, after;
    unsigned char *state = NULL;
    if (!d)
        return 0;
    Atom wm_state = XInternAtom(d, "WM_STATE", False);
    if (XGetWindowProperty(d, h, wm_state, 0, 1, False, wm_state, &type, &format, &count,
                           &after, &state) == Success && state) {
        iconic = count == 1 && *(long *)state == 3; /* IconicState */
        XFree(state);
    }
    return iconic;
}

int ShowWindow(unsigned int h, int cmd)
{
    Display *d = display();
    if (!d)
        return 0;
    XMapRaised(d, h); /* SW_RESTORE */
    XFlush(d);
    return 1;
}
