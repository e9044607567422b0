/* Stand-in for the window functions of Windows' user32.dll that Engine's mdlWindows calls, built as
   libuser32.so for Mono on Linux, over Xlib on the X display ($DISPLAY). A window handle is an X
   window id; the desktop is the root window and the top-level windows are its children, first the
   topmost. A window's text is its title (WM_NAME), and it is visible when it is mapped and
   viewable. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdint.h>
#include <string.h>

static Display *display;

/* A window that has gone away is not an error of the caller: X errors are ignored. */
static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

static Display *open_display(void) {
    if (!display) {
        XSetErrorHandler(ignore_error);
        display = XOpenDisplay(NULL);
    }
    return display;
}

/* The top-level windows, topmost first; their count in *count. Free with XFree. */
static Window *top_level_windows(unsigned int *count) {
    Window root, parent, *children = NULL;
    *count = 0;
    if (!open_display() || !XQueryTree(display, DefaultRootWindow(display), &root, &parent, &children, count)) return NULL;
    for (unsigned int i = 0; i < *count / 2; i++) {
        Window w = children[i];
        children[i] = children[*count - 1 - i];
        children[*count - 1 - i] = w;
    }
    return children;
}

intptr_t GetDesktopWindow(void) {
    return open_display() ? (intptr_t)DefaultRootWindow(display) : 0;
}

/* GW_HWNDFIRST (0): the first top-level window; GW_HWNDNEXT (2): the one after hWnd, 0 after the last. */
int GetWindow(int hWnd, int wCmd) {
    unsigned int count;
    Window *windows = top_level_windows(&count);
    int found = 0;
    if (wCmd == 0 && count > 0) found = (int)windows[0];
    for (unsigned int i = 0; wCmd == 2 && i + 1 < count; i++)
        if (windows[i] == (Window)hWnd) { found = (int)windows[i + 1]; break; }
    if (windows) XFree(windows);
    return found;
}

static int fetch_title(int hWnd, char *buffer, int size) {
    char *name = NULL;
    int length = 0;
    if (open_display() && XFetchName(display, (Window)hWnd, &name) && name) {
        length = (int)strlen(name);
        if (buffer && size > 0) {
            if (length > size - 1) length = size - 1;
            memcpy(buffer, name, length);
            buffer[length] = 0;
        }
        XFree(name);
    } else if (buffer && size > 0) buffer[0] = 0;
    return length;
}

int GetWindowTextLengthA(int hWnd) { return fetch_title(hWnd, NULL, 0); }

/* Copies at most cch - 1 characters of the title and a terminating null; returns the count copied. */
int GetWindowTextA(int hWnd, char *lpString, int cch) { return fetch_title(hWnd, lpString, cch); }

static int viewable(Window w, XWindowAttributes *attributes) {
    return open_display() && XGetWindowAttributes(display, w, attributes) && attributes->map_state == IsViewable;
}

int IsWindowVisible(int hWnd) {
    XWindowAttributes attributes;
    return viewable((Window)hWnd, &attributes);
}

/* The topmost visible top-level window that holds the point of the root window; 0 where none does. */
intptr_t WindowFromPoint(int x, int y) {
    unsigned int count;
    Window *windows = top_level_windows(&count);
    intptr_t found = 0;
    XWindowAttributes a;
    for (unsigned int i = 0; i < count && !found; i++)
        if (viewable(windows[i], &a) && x >= a.x && x < a.x + a.width && y >= a.y && y < a.y + a.height)
            found = (intptr_t)windows[i];
    if (windows) XFree(windows);
    return found;
}
