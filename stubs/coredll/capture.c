/* Stand-in for Windows CE's coredll (part): GetDC, ReleaseDC and BitBlt as the app's screenshot
 * (modAppLayout app_CatturaForm) uses them: copy a window (or the screen, GetDC(0)) into a bitmap's
 * Graphics (Graphics.GetHdc). Here a window is an X window (Mono's Control.Handle) and the HDC of a
 * Graphics is libgdiplus's GpGraphics, so the copy is XGetImage drawn with GdipDrawImageRectI. Both
 * libraries are already loaded by Mono's System.Windows.Forms and System.Drawing; they are looked up with
 * dlopen so this library needs neither at build time. Other copies (window to window) are not done (0). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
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
    pXDestroyImage = dlsym(x11, "XDestroyImage");
    pGdipCreateBitmapFromScan0 = dlsym(gdip, "GdipCreateBitmapFromScan0");
    pGdipDrawImageRectI = dlsym(gdip, "GdipDrawImageRectI");
    pGdipDisposeImage = dlsym(gdip, "GdipDisposeImage");
    pGdipGetDC = dlsym(gdip, "GdipGetDC");
    pGdipReleaseDC = dlsym(gdip, "GdipReleaseDC");
    if (!pXOpenDisplay || !pXGetImage || !pGdipCreateBitmapFromScan0 || !pGdipDrawImageRectI || !pGdipGetDC ||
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
