/*
 * Stand-in for the Windows user32.dll and gdi32.dll entry points that User32.vb declares
 * (SetProcessDPIAware, GetDC, ReleaseDC, GetDeviceCaps), built as libuser32.so for Mono on
 * Linux. A device context is the X display the program runs on, and GetDeviceCaps answers
 * LOGPIXELSX and LOGPIXELSY with that display's DPI (192 under `Xvfb -dpi 192`).
 */
#include <X11/Xlib.h>

#define LOGPIXELSX 88
#define LOGPIXELSY 90

int SetProcessDPIAware(void)
{
    return 1;
}

/* Only the screen's context is known here, so the window handle is not read. */
void *GetDC(void *hWnd)
{
    (void)hWnd;
    return XOpenDisplay(NULL);
}

void *ReleaseDC(void *hWnd, void *hDc)
{
    (void)hWnd;
    if (hDc != NULL)
        XCloseDisplay((Display *)hDc);
    return (void *)1;
}

/* Dots per inch from the screen's size in pixels and in millimetres; other indexes give 0. */
int GetDeviceCaps(void *hdc, int nIndex)
{
    Display *display = (Display *)hdc;
    int screen;

    if (display == NULL)
        return 0;
    screen = DefaultScreen(display);
    if (nIndex == LOGPIXELSX)
        return (int)(DisplayWidth(display, screen) * 25.4 / DisplayWidthMM(display, screen) + 0.5);
    if (nIndex == LOGPIXELSY)
        return (int)(DisplayHeight(display, screen) * 25.4 / DisplayHeightMM(display, screen) + 0.5);
    return 0;
}
