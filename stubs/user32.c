/* Stand-in for Windows' user32.dll under Mono on Linux: HDRswitch's Form1 and ScreenResolution
 * declare these functions with Lib "user32", and Mono loads libuser32.so for them. They answer
 * from the X server named by DISPLAY. The display mode is the X screen's size with a refresh rate
 * that this stand-in holds (60 at start). Each call leaves a line in the file named by
 * HDRSWITCH_STUB_LOG, else on standard error.
 * Build: gcc -shared -fPIC -o libuser32.so user32.c -lX11 */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

typedef struct { int left, top, right, bottom; } RECT;

/* Windows' DEVMODEA, the display fields of its unions. */
typedef struct {
    char dmDeviceName[32];
    short dmSpecVersion, dmDriverVersion, dmSize, dmDriverExtra;
    int dmFields, dmPositionX, dmPositionY, dmDisplayOrientation, dmDisplayFixedOutput;
    short dmColor, dmDuplex, dmYResolution, dmTTOption, dmCollate;
    char dmFormName[32];
    short dmLogPixels;
    int dmBitsPerPel, dmPelsWidth, dmPelsHeight, dmDisplayFlags, dmDisplayFrequency;
    int dmICMMethod, dmICMIntent, dmMediaType, dmDitherType, dmReserved1, dmReserved2;
    int dmPanningWidth, dmPanningHeight;
} DEVMODEA;

#define ENUM_CURRENT_SETTINGS (-1)
#define DM_BITSPERPEL 0x40000
#define DM_PELSWIDTH 0x80000
#define DM_PELSHEIGHT 0x100000
#define DM_DISPLAYFREQUENCY 0x400000

static Display *display;
static int refresh_rate = 60;

static Display *x(void)
{
    if (!display)
        display = XOpenDisplay(NULL);
    return display;
}

static void say(const char *format, ...)
{
    const char *name = getenv("HDRSWITCH_STUB_LOG");
    FILE *out = name && *name ? fopen(name, "a") : NULL;
    va_list args;
    va_start(args, format);
    vfprintf(out ? out : stderr, format, args);
    va_end(args);
    if (out)
        fclose(out);
}

/* The top-level window (a child of the root) that holds the input focus, as Windows' foreground window. */
void *GetForegroundWindow(void)
{
    Window focus = None, root = None, parent, *children;
    unsigned int count;
    int revert;
    if (x())
        XGetInputFocus(display, &focus, &revert);
    if (focus == PointerRoot)
        focus = None;
    while (focus != None && XQueryTree(display, focus, &root, &parent, &children, &count)) {
        if (children)
            XFree(children);
        if (parent == root)
            break;
        focus = parent;
    }
    say("user32: GetForegroundWindow 0x%lx\n", focus);
    return (void *)focus;
}

int GetWindowRect(void *hwnd, RECT *rect)
{
    XWindowAttributes a;
    Window child;
    int left, top, found;
    /* A null window has no place, nor any title below, as in Windows. */
    found = hwnd && x() && XGetWindowAttributes(display, (Window)hwnd, &a) &&
            XTranslateCoordinates(display, (Window)hwnd, a.root, 0, 0, &left, &top, &child);
    if (!found) {
        say("user32: GetWindowRect 0x%lx none\n", (Window)hwnd);
        return 0;
    }
    rect->left = left;
    rect->top = top;
    rect->right = left + a.width;
    rect->bottom = top + a.height;
    say("user32: GetWindowRect 0x%lx %d,%d,%d,%d\n", (Window)hwnd, left, top, rect->right, rect->bottom);
    return 1;
}

/* Copies the window's title into text, at most size - 1 bytes and a null; returns the title's length. */
static int title(Window hwnd, char *text, int size)
{
    char *name = NULL;
    int length = 0;
    if (hwnd && x() && XFetchName(display, hwnd, &name) && name) {
        length = strlen(name);
        if (length >= size)
            length = size - 1;
        if (text)
            memcpy(text, name, length);
        XFree(name);
    }
    if (text)
        text[length] = '\0';
    return length;
}

int GetWindowTextA(int hwnd, char *text, int size)
{
    int length = size > 0 ? title((unsigned int)hwnd, text, size) : 0;
    say("user32: GetWindowTextA 0x%x \"%s\"\n", hwnd, length ? text : "");
    return length;
}

int GetWindowTextLengthA(void *hwnd)
{
    int length = title((Window)hwnd, NULL, 1 << 30);
    say("user32: GetWindowTextLengthA 0x%lx %d\n", (Window)hwnd, length);
    return length;
}

/* A top-level window whose class and title match; a null class or title matches any. */
void *FindWindowA(const char *class_name, const char *window_name)
{
    Window root, parent, *children = NULL, found = None;
    unsigned int count = 0, i;
    if (x())
        XQueryTree(display, DefaultRootWindow(display), &root, &parent, &children, &count);
    for (i = 0; i < count && found == None; i++) {
        XClassHint hint = { NULL, NULL };
        char *name = NULL;
        XGetClassHint(display, children[i], &hint);
        XFetchName(display, children[i], &name);
        if ((!class_name || (hint.res_class && !strcmp(class_name, hint.res_class))) &&
            (!window_name || !strcmp(window_name, name ? name : "")))
            found = children[i];
        if (hint.res_name) XFree(hint.res_name);
        if (hint.res_class) XFree(hint.res_class);
        if (name) XFree(name);
    }
    if (children)
        XFree(children);
    say("user32: FindWindowA \"%s\" \"%s\" 0x%lx\n", class_name ? class_name : "", window_name ? window_name : "", found);
    return (void *)found;
}

int EnumDisplaySettingsA(const char *device, int mode, DEVMODEA *dm)
{
    if (mode != ENUM_CURRENT_SETTINGS || !x())
        return 0;
    dm->dmPelsWidth = DisplayWidth(display, DefaultScreen(display));
    dm->dmPelsHeight = DisplayHeight(display, DefaultScreen(display));
    dm->dmBitsPerPel = DefaultDepth(display, DefaultScreen(display));
    dm->dmDisplayFrequency = refresh_rate;
    dm->dmFields = DM_BITSPERPEL | DM_PELSWIDTH | DM_PELSHEIGHT | DM_DISPLAYFREQUENCY;
    say("user32: EnumDisplaySettingsA %dx%d at %d Hz\n", dm->dmPelsWidth, dm->dmPelsHeight, refresh_rate);
    return 1;
}

int ChangeDisplaySettingsA(DEVMODEA *dm, int flags)
{
    if (dm && (dm->dmFields & DM_DISPLAYFREQUENCY))
        refresh_rate = dm->dmDisplayFrequency;
    say("user32: ChangeDisplaySettingsA refresh rate %d Hz\n", refresh_rate);
    return 0;
}
