/* Stand-in for the Windows DLL user32: only FindWindow, which returns the id of a top-level X window
   whose title is exactly lpWindowName, else 0. Mapped for Mono by the dllmap in mwMmpTools.dll.config. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <string.h>

static unsigned long Find(Display *dpy, Window win, const char *title, int depth)
{
    Window root, parent, *kids = NULL;
    unsigned int n, i;
    unsigned long found = 0;
    char *name = NULL;
    if (XFetchName(dpy, win, &name) && name) {
        if (strcmp(name, title) == 0) found = win;
        XFree(name);
    }
    if (!found && depth < 2 && XQueryTree(dpy, win, &root, &parent, &kids, &n)) {
        for (i = 0; i < n && !found; i++) found = Find(dpy, kids[i], title, depth + 1);
    }
    if (kids) XFree(kids);
    return found;
}

unsigned long FindWindow(const char *lpClassName, const char *lpWindowName)
{
    Display *dpy;
    unsigned long found;
    (void)lpClassName;
    if (!lpWindowName || !(dpy = XOpenDisplay(NULL))) return 0;
    found = Find(dpy, DefaultRootWindow(dpy), lpWindowName, 0);
    XCloseDisplay(dpy);
    return found;
}
