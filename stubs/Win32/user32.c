/* Stand-in for the Windows user32.dll functions that Telmevio.Common.Win32 calls, on X11: window
 * handles are X windows (as Mono's Windows Forms makes them), titles their WM_NAME, the foreground
 * window the one holding the input focus (or else the one named active on the root), and a posted
 * message a message in the window's queue.
 * Each call is recorded in the file WIN32_STANDIN_LOG names, when it is set. */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>

static Display *display(void)
{
    static Display *d;
    if (!d)
        d = XOpenDisplay(NULL);
    return d;
}

static void record(const char *format, ...)
{
    const char *path = getenv("WIN32_STANDIN_LOG");
    FILE *log;
    va_list args;
    if (!path || !(log = fopen(path, "a")))
        return;
    va_start(args, format);
    vfprintf(log, format, args);
    va_end(args);
    fputc('\n', log);
    fclose(log);
}

/* The top-level window (the child of the root) that holds the window. */
static Window toplevel(Display *d, Window w)
{
    Window root, parent, *children;
    unsigned int count;
    while (w && XQueryTree(d, w, &root, &parent, &children, &count))
    {
        if (children)
            XFree(children);
        if (parent == root || !parent)
            return w;
        w = parent;
    }
    return w;
}

/* UTF-8 to UTF-16, as far as the buffer holds; returns the length written. */
static int widen(const char *text, uint16_t *target, int max)
{
    const unsigned char *s = (const unsigned char *)text;
    int n = 0;
    while (*s && n < max - 1)
    {
        unsigned int c = *s++;
        if (c >= 0xC0 && c < 0xE0 && *s) c = ((c & 0x1F) << 6) | (*s++ & 0x3F);
        else if (c >= 0xE0 && c < 0xF0 && s[0] && s[1]) { c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        target[n++] = (uint16_t)c;
    }
    target[n] = 0;
    return n;
}

static void narrow(const uint16_t *text, char *target, int max)
{
    int n = 0;
    for (; text && *text && n < max - 4; text++)
    {
        unsigned int c = *text;
        if (c < 0x80) target[n++] = (char)c;
        else if (c < 0x800) { target[n++] = (char)(0xC0 | (c >> 6)); target[n++] = (char)(0x80 | (c & 0x3F)); }
        else { target[n++] = (char)(0xE0 | (c >> 12)); target[n++] = (char)(0x80 | ((c >> 6) & 0x3F)); target[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    target[n] = 0;
}

static int title(Display *d, Window w, char *target, int max)
{
    char *name = NULL;
    target[0] = 0;
    if (d && w && XFetchName(d, w, &name) && name)
    {
        snprintf(target, max, "%s", name);
        XFree(name);
    }
    return (int)strlen(target);
}

int GetWindowTextW(void *hwnd, uint16_t *text, int max)
{
    char name[1024];
    Display *d = display();
    title(d, d ? toplevel(d, (Window)hwnd) : 0, name, sizeof name);
    record("GetWindowText %lx \"%s\"", (unsigned long)hwnd, name);
    return max > 0 ? widen(name, text, max) : 0;
}

/* The window named active on the root (_NET_ACTIVE_WINDOW, as a window manager names it; the Explorer
 * stand-in names its form there), while it or its top-level window is shown; else 0. */
static Window active(Display *d)
{
    Window root, parent, *children = NULL, *inner, named = 0, found = 0;
    unsigned int count = 0, innerCount, i, j;
    unsigned long items, after;
    unsigned char *data = NULL;
    Atom type;
    int format;
    XWindowAttributes attributes;
    if (XGetWindowProperty(d, DefaultRootWindow(d), XInternAtom(d, "_NET_ACTIVE_WINDOW", False), 0, 1, False, XA_WINDOW,
                           &type, &format, &items, &after, &data) == Success && data)
    {
        if (items == 1)
            named = *(Window *)data;
        XFree(data);
    }
    if (named && XQueryTree(d, DefaultRootWindow(d), &root, &parent, &children, &count))
    {
        for (i = 0; i < count && !found; i++)
        {
            if (!XGetWindowAttributes(d, children[i], &attributes) || attributes.map_state != IsViewable)
                continue;
            if (children[i] == named)
                found = named;
            else if (XQueryTree(d, children[i], &root, &parent, &inner, &innerCount))
            {
                for (j = 0; j < innerCount; j++)
                    if (inner[j] == named)
                        found = named;
                if (inner)
                    XFree(inner);
            }
        }
        if (children)
            XFree(children);
    }
    return found;
}

void *GetForegroundWindow(void)
{
    Display *d = display();
    Window focus = 0;
    int revert;
    if (d)
        XGetInputFocus(d, &focus, &revert);
    if (focus == PointerRoot || focus == None || (d && focus == DefaultRootWindow(d)))
        focus = d ? active(d) : 0;
    else
        focus = d ? toplevel(d, focus) : 0;
    record("GetForegroundWindow %lx", (unsigned long)focus);
    return (void *)focus;
}

/* The top-level window with the title; the class name is not kept by X and is not compared. */
void *FindWindowW(const uint16_t *className, const uint16_t *windowName)
{
    char wanted[1024], name[1024];
    Display *d = display();
    Window root, parent, *children = NULL, found = 0;
    unsigned int count = 0, i;
    narrow(windowName, wanted, sizeof wanted);
    if (d && XQueryTree(d, DefaultRootWindow(d), &root, &parent, &children, &count))
    {
        for (i = 0; i < count && !found; i++)
            if (title(d, children[i], name, sizeof name) && strcmp(name, wanted) == 0)
                found = children[i];
        if (children)
            XFree(children);
    }
    record("FindWindow \"%s\" %lx", wanted, (unsigned long)found);
    return (void *)found;
}

/* A posted message goes into the window's message queue as Mono's Windows Forms posts one: a client
 * message _SWF_PostMessageAtom with the handle, message, wParam and lParam. */
int PostMessageW(void *hwnd, unsigned int message, uintptr_t wParam, intptr_t lParam)
{
    Display *d = display();
    XClientMessageEvent event;
    record("PostMessage %lx %x %lx", (unsigned long)hwnd, message, (unsigned long)wParam);
    if (!d || !hwnd)
        return 0;
    memset(&event, 0, sizeof event);
    event.type = ClientMessage;
    event.display = d;
    event.window = (Window)hwnd;
    event.message_type = XInternAtom(d, "_SWF_PostMessageAtom", False);
    event.format = 32;
    event.data.l[0] = (long)hwnd;
    event.data.l[1] = (long)message;
    event.data.l[2] = (long)wParam;
    event.data.l[3] = (long)lParam;
    XSendEvent(d, (Window)hwnd, False, NoEventMask, (XEvent *)&event);
    XFlush(d);
    return 1;
}
