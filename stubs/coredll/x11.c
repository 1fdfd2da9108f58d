/* Stand-in for Windows CE's coredll (part): the calls that act on the screen, done on this machine's X
 * display (Mono's Control.Handle is an X window). GetDC, ReleaseDC and BitBlt as the app's screenshot
 * (modAppLayout app_CatturaForm) uses them: copy a window (or the screen, GetDC(0)) into a bitmap's
 * Graphics (Graphics.GetHdc); the HDC of a Graphics is libgdiplus's GpGraphics, so the copy is XGetImage
 * drawn with GdipDrawImageRectI. ShowWindow of a form: minimized or hidden is unmapped, shown is mapped
 * (the server minimizes its own form); a handle that is no X window (a stand-in window of coredll.c) is
 * left alone. Both libraries are already loaded by Mono's System.Windows.Forms and System.Drawing; they
 * are looked up with dlopen so this library needs neither at build time. Other copies (window to window)
 * are not done (0). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <unistd.h>
#include <stdlib.h>

#define DC_MAGIC 0x43454443 /* "CEDC" */
#define SRCCOPY 0x00CC0020
#define PixelFormat32bppARGB 0x0026200A

typedef struct { int magic; unsigned long window; } window_dc;
typedef struct { int width, height, xoffset, format; char *data; int byte_order, bitmap_unit, bitmap_bit_order,
                 bitmap_pad, depth, bytes_per_line, bits_per_pixel; } ximage_head; /* leading fields of XImage */

static void *x11, *gdip, *display;
static void *(*pXOpenDisplay)(const char *);
static unsigned long (*pXDefaultRootWindow)(void *);
static int (*pXQueryTree)(void *, unsigned long, unsigned long *, unsigned long *, unsigned long **, unsigned *);
static int (*pXMapWindow)(void *, unsigned long);
static int (*pXUnmapWindow)(void *, unsigned long);
static int (*pXFlush)(void *);
static int (*pXFree)(void *);
static void *(*pXSetErrorHandler)(void *);
static int (*pXGetWindowAttributes)(void *, unsigned long, void *);
static int (*pXCloseDisplay)(void *);
typedef struct { int x, y, width, height, border_width, depth; void *visual; unsigned long root; int c_class, bit_gravity,
                 win_gravity, backing_store; unsigned long backing_planes, backing_pixel; int save_under;
                 unsigned long colormap; int map_installed, map_state; long all_event_masks, your_event_mask,
                 do_not_propagate_mask; int override_redirect; void *screen; } x_window_attributes;
static void *(*pXGetImage)(void *, unsigned long, int, int, unsigned, unsigned, unsigned long, int);
static int (*pXDestroyImage)(void *);
static int (*pGdipCreateBitmapFromScan0)(int, int, int, int, void *, void **);
static int (*pGdipDrawImageRectI)(void *, void *, int, int, int, int);
static int (*pGdipDisposeImage)(void *);
static int (*pGdipGetDC)(void *, void **);
static int (*pGdipReleaseDC)(void *, void *);

static int load(void) {
    if (display) return 1;
    if (!x11) x11 = dlopen("libX11.so.6", RTLD_LAZY);
    if (!gdip) gdip = dlopen("libgdiplus.so.0", RTLD_LAZY);
    if (!gdip) gdip = dlopen("libgdiplus.so", RTLD_LAZY);
    if (!x11 || !gdip) return 0;
    pXOpenDisplay = dlsym(x11, "XOpenDisplay");
    pXDefaultRootWindow = dlsym(x11, "XDefaultRootWindow");
    pXGetImage = dlsym(x11, "XGetImage");
    pXQueryTree = dlsym(x11, "XQueryTree");
    pXMapWindow = dlsym(x11, "XMapWindow");
    pXUnmapWindow = dlsym(x11, "XUnmapWindow");
    pXFlush = dlsym(x11, "XFlush");
    pXFree = dlsym(x11, "XFree");
    pXSetErrorHandler = dlsym(x11, "XSetErrorHandler");
    pXGetWindowAttributes = dlsym(x11, "XGetWindowAttributes");
    pXCloseDisplay = dlsym(x11, "XCloseDisplay");
    pXDestroyImage = dlsym(x11, "XDestroyImage");
    pGdipCreateBitmapFromScan0 = dlsym(gdip, "GdipCreateBitmapFromScan0");
    pGdipDrawImageRectI = dlsym(gdip, "GdipDrawImageRectI");
    pGdipDisposeImage = dlsym(gdip, "GdipDisposeImage");
    pGdipGetDC = dlsym(gdip, "GdipGetDC");
    pGdipReleaseDC = dlsym(gdip, "GdipReleaseDC");
    if (!pXOpenDisplay || !pXGetImage || !pXQueryTree || !pXMapWindow || !pXUnmapWindow || !pXFlush || !pXFree ||
        !pXSetErrorHandler || !pXGetWindowAttributes || !pXCloseDisplay || !pGdipCreateBitmapFromScan0 || !pGdipDrawImageRectI || !pGdipGetDC ||
        !pGdipReleaseDC) return 0;
    display = pXOpenDisplay(NULL);
    return display != NULL;
}

intptr_t GetDC(intptr_t h) {
    window_dc *dc;
    if (!load()) return 0;
    dc = calloc(1, sizeof *dc);
    dc->magic = DC_MAGIC;
    dc->window = h ? (unsigned long)h : pXDefaultRootWindow(display);
    return (intptr_t)dc;
}

int ReleaseDC(intptr_t h, intptr_t dc) {
    window_dc *d = (window_dc *)dc;
    if (!d || d->magic != DC_MAGIC) return 0;
    d->magic = 0;
    free(d);
    return 1;
}

int BitBlt(intptr_t d, int x, int y, int w, int h, intptr_t s, int sx, int sy, int rop) {
    window_dc *src = (window_dc *)s;
    void *img, *bmp = NULL;
    int ok = 0;
    if (!d || !src || src->magic != DC_MAGIC || rop != SRCCOPY || w <= 0 || h <= 0 || !load()) return 0;
    img = pXGetImage(display, src->window, sx, sy, (unsigned)w, (unsigned)h, ~0UL, 2 /* ZPixmap */);
    if (!img) return 0;
    ximage_head *im = img;
    if (im->bits_per_pixel == 32) /* the screen's pixels are opaque: alpha byte set */
        for (int r = 0; r < im->height; r++)
            for (int c = 0; c < im->width; c++) im->data[r * im->bytes_per_line + c * 4 + 3] = (char)0xFF;
    if (im->bits_per_pixel == 32 &&
        pGdipCreateBitmapFromScan0(im->width, im->height, im->bytes_per_line, PixelFormat32bppARGB, im->data, &bmp) == 0) {
        void *hdc;
        /* The Graphics is busy while its HDC is out: handed back for the drawing, then taken again. */
        pGdipReleaseDC((void *)d, (void *)d);
        ok = pGdipDrawImageRectI((void *)d, bmp, x, y, im->width, im->height) == 0;
        pGdipGetDC((void *)d, &hdc);
        pGdipDisposeImage(bmp);
    }
    pXDestroyImage(img);
    return ok;
}

/* The top-level X window (child of the root) that holds window w, or 0 when w is no X window. XQueryTree
 * answers synchronously; an error (no such window) is caught by a handler set for the call only. */
static int x_error;
static int on_x_error(void *d, void *e) { x_error = 1; return 0; }
static unsigned long top_window(unsigned long w) {
    unsigned long rootw, parent, *children;
    unsigned n;
    void *old = pXSetErrorHandler((void *)on_x_error);
    x_error = 0;
    for (;;) {
        if (!pXQueryTree(display, w, &rootw, &parent, &children, &n) || x_error) { w = 0; break; }
        if (children) pXFree(children);
        if (parent == rootw || !parent) break;
        w = parent;
    }
    pXSetErrorHandler(old);
    return w;
}

/* A form minimized while it loads (before it is first shown) stays minimized on CE; Mono maps it after
 * Load: a short thread (its own display connection, no managed code) unmaps it once it is mapped. */
static void *unmap_when_shown(void *arg) {
    unsigned long w = (unsigned long)(uintptr_t)arg;
    void *d = pXOpenDisplay(NULL);
    x_window_attributes a;
    for (int i = 0; d && i < 100; i++) {
        usleep(50000);
        if (pXGetWindowAttributes(d, w, &a) && a.map_state == 2 /* IsViewable */) {
            pXUnmapWindow(d, w);
            pXFlush(d);
            break;
        }
    }
    if (d) pXCloseDisplay(d);
    return NULL;
}

int ShowWindow(intptr_t h, int c) {
    unsigned long w;
    x_window_attributes a;
    pthread_t t;
    if (!h || !load() || !(w = top_window((unsigned long)h))) return 1;
    if (c == 0 || c == 2 || c == 6 || c == 7 || c == 11) { /* hide, minimize */
        if (pXGetWindowAttributes(display, w, &a) && a.map_state != 2 &&
            pthread_create(&t, NULL, unmap_when_shown, (void *)(uintptr_t)w) == 0)
            pthread_detach(t);
        pXUnmapWindow(display, w);
    } else pXMapWindow(display, w);
    pXFlush(display);
    return 1;
}
