/* Stand-in for Windows' user32.dll over X11 (no Windows here): the three calls the plug-in makes.
   Built as libuser32.so, which Mono loads for "user32.dll". */
#include <X11/Xlib.h>
#include <string.h>

static Display *d;

static int ignore(Display *x, XErrorEvent *e) { return 0; }

static int titled(Window w, const char *title)
{
    Atom type; int format, same = 0; unsigned long n, rest; unsigned char *p = NULL; char *name;
    XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 1024, False,
                       XInternAtom(d, "UTF8_STRING", False), &type, &format, &n, &rest, &p);
    if (p) { same = !strcmp((char *)p, title); XFree(p); return same; }
    if (XFetchName(d, w, &name) && name) { same = !strcmp(name, title); XFree(name); }
    return same;
}

static Window find(Window w, const char *title)
{
    Window root, parent, *kids = NULL, hit = 0; unsigned int n = 0, i;
    if (!XQueryTree(d, w, &root, &parent, &kids, &n)) return 0;
    for (i = 0; i < n && !hit; i++) hit = titled(kids[i], title) ? kids[i] : find(kids[i], title);
    if (kids) XFree(kids);
    return hit;
}

/* Runs one call with X errors (a window gone meanwhile) ignored, and Mono's own handler back after. */
#define X_CALL(expr) { if (!d && !(d = XOpenDisplay(NULL))) return 0; \
    XErrorHandler old = XSetErrorHandler(ignore); int r = (expr); XSync(d, False); XSetErrorHandler(old); return r; }

int FindWindowA(const char *cls, const char *title) X_CALL(title ? (int)find(DefaultRootWindow(d), title) : 0)

int SetActiveWindow(int w) X_CALL((XSetInputFocus(d, w, RevertToParent, CurrentTime), w))

int BringWindowToTop(int w) X_CALL(XRaiseWindow(d, w))
