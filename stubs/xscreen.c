/*
 * Stand-in for the three Windows screen calls that AllaNo's ColorAbsorber makes
 * (user32 GetDC and ReleaseDC, gdi32 GetPixel), reading the X screen instead.
 * AllaNo.dll.config maps "user32" and "gdi32" to this library under Mono.
 * One display connection ($DISPLAY) is opened once; a device context is only a
 * token for it. GetPixel reads one pixel of the root window and returns it as a
 * COLORREF (0x00BBGGRR), or CLR_INVALID (0xFFFFFFFF) when it can't be read.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <pthread.h>

static Display *display;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int ignore_error(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

int GetDC(int hwnd)
{
    (void)hwnd;
    pthread_mutex_lock(&lock);
    if (!display && (display = XOpenDisplay(NULL)))
        XSetErrorHandler(ignore_error);
    pthread_mutex_unlock(&lock);
    return display ? 1 : 0;
}

int ReleaseDC(int hwnd, int hdc) { (void)hwnd; return hdc ? 1 : 0; }

static unsigned int channel(unsigned long pixel, unsigned long mask)
{
    unsigned int shift = 0, bits = 0;
    if (!mask) return 0;
    while (!(mask & 1)) { mask >>= 1; shift++; }
    while (mask & 1) { mask >>= 1; bits++; }
    return (unsigned int)(((pixel >> shift) & ((1UL << bits) - 1)) * 255 / ((1UL << bits) - 1));
}

unsigned int GetPixel(int hdc, int x, int y)
{
    unsigned int color = 0xFFFFFFFFu;
    XImage *image;
    if (!hdc || !display || x < 0 || y < 0) return color;
    pthread_mutex_lock(&lock);
    image = XGetImage(display, DefaultRootWindow(display), x, y, 1, 1, AllPlanes, ZPixmap);
    if (image) {
        unsigned long pixel = XGetPixel(image, 0, 0);
        color = channel(pixel, image->red_mask) | channel(pixel, image->green_mask) << 8
              | channel(pixel, image->blue_mask) << 16;
        XDestroyImage(image);
    }
    pthread_mutex_unlock(&lock);
    return color;
}
