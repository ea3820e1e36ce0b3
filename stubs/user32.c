/* Stand-in for Windows' user32 on Linux: a native library that Mono loads for the
 * DllImport("user32.dll") of CharmCommonMethod's APIOperation. It holds only the called
 * functions and hands the work on to Xlib on the running display ($DISPLAY): a window
 * handle is an X window id. */
#include <string.h>
#include <glib.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

#define SW_SHOW 5
#define SW_RESTORE 9

static XErrorHandler previous;
static int failed;

static int note_error(Display *d, XErrorEvent *e)
{
    failed = 1;
    return 0;
}

/* Opens the display; X errors on it are noted instead of ending the process. */
static Display *open_display(void)
{
    Display *d = XOpenDisplay(NULL);
    if (d != NULL) {
        failed = 0;
        previous = XSetErrorHandler(note_error);
    }
    return d;
}

static void close_display(Display *d)
{
    XSync(d, False);
    XSetErrorHandler(previous);
    XCloseDisplay(d);
}

static int has_title(Display *d, Window w, const char *title)
{
    Atom type;
    int format, match = 0;
    unsigned long n, after;
    unsigned char *prop = NULL;
    char *name = NULL;
    if (XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 1024, False,
            XInternAtom(d, "UTF8_STRING", False), &type, &format, &n, &after, &prop) == Success && prop != NULL) {
        match = strcmp((char *)prop, title) == 0;
        XFree(prop);
    }
    if (!match && XFetchName(d, w, &name) && name != NULL) {
        match = strcmp(name, title) == 0;
        XFree(name);
    }
    return match;
}

/* The first window below w, in tree order, whose title is title; a window manager's
 * frames are looked through. */
static Window find(Display *d, Window w, const char *title)
{
    Window root, parent, *children = NULL, found = 0;
    unsigned int n, i;
    if (!XQueryTree(d, w, &root, &parent, &children, &n))
        return 0;
    for (i = 0; i < n && !found; i++)
        found = has_title(d, children[i], title) ? children[i] : find(d, children[i], title);
    if (children != NULL)
        XFree(children);
    return found;
}

/* The window whose title equals windowName (UTF-16), else 0; the class is not looked at. */
Window FindWindowW(const gunichar2 *className, const gunichar2 *windowName)
{
    Display *d;
    Window found = 0;
    char *title = windowName != NULL ? g_utf16_to_utf8(windowName, -1, NULL, NULL, NULL) : NULL;
    if (title != NULL && (d = open_display()) != NULL) {
        found = find(d, DefaultRootWindow(d), title);
        close_display(d);
    }
    g_free(title);
    return found;
}

/* Whether the window manager has the window iconic (its WM_STATE). */
int IsIconic(Window w)
{
    Display *d = open_display();
    Atom wmState, type;
    int format, iconic = 0;
    unsigned long n, after;
    unsigned char *prop = NULL;
    if (d == NULL)
        return 0;
    wmState = XInternAtom(d, "WM_STATE", False);
    if (XGetWindowProperty(d, w, wmState, 0, 2, False, wmState, &type, &format, &n, &after, &prop) == Success && prop != NULL) {
        iconic = format == 32 && n > 0 && ((long *)prop)[0] == IconicState;
        XFree(prop);
    }
    close_display(d);
    return iconic;
}

/* SW_SHOW and SW_RESTORE map and raise the window; nonzero if it was visible before. */
int ShowWindow(Window w, int nCmdShow)
{
    Display *d = open_display();
    XWindowAttributes a;
    int wasVisible;
    if (d == NULL)
        return 0;
    wasVisible = XGetWindowAttributes(d, w, &a) && a.map_state != IsUnmapped;
    if (nCmdShow == SW_SHOW || nCmdShow == SW_RESTORE)
        XMapRaised(d, w);
    close_display(d);
    return wasVisible;
}

/* Raises the window and gives it the input focus; nonzero on success. */
int SetForegroundWindow(Window w)
{
    Display *d = open_display();
    if (d == NULL)
        return 0;
    XRaiseWindow(d, w);
    XSetInputFocus(d, w, RevertToParent, CurrentTime);
    close_display(d);
    return !failed;
}
