/* Stand-in for Windows CE's coredll (part): keybd_event, a key a program sends as if typed (ce_SendKey:
 * Tab and Shift+Tab move between a page's fields on Up and Down; the on-screen keyboard clsSipMobile
 * types letters, digits and Caps Lock). Done on this machine's X display with the XTEST extension, so the
 * key reaches the window that has the keyboard, as on the unit. libX11 (loaded by Mono's Windows Forms)
 * and libXtst are looked up with dlopen; without them the key is dropped. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <stddef.h>
#include <pthread.h>

#define KEYEVENTF_KEYUP 0x2

static void *x11, *xtst, *display;
static void *(*pXOpenDisplay)(const char *);
static unsigned char (*pXKeysymToKeycode)(void *, unsigned long);
static int (*pXFlush)(void *);
static int (*pXTestFakeKeyEvent)(void *, unsigned, int, unsigned long);

static int load(void) {
    if (display) return 1;
    if (!x11) x11 = dlopen("libX11.so.6", RTLD_LAZY);
    if (!xtst) xtst = dlopen("libXtst.so.6", RTLD_LAZY);
    if (!x11 || !xtst) return 0;
    pXOpenDisplay = dlsym(x11, "XOpenDisplay");
    pXKeysymToKeycode = dlsym(x11, "XKeysymToKeycode");
    pXFlush = dlsym(x11, "XFlush");
    pXTestFakeKeyEvent = dlsym(xtst, "XTestFakeKeyEvent");
    if (!pXOpenDisplay || !pXKeysymToKeycode || !pXFlush || !pXTestFakeKeyEvent) return 0;
    display = pXOpenDisplay(NULL);
    return display != NULL;
}

/* The X keysym of a Windows virtual key (0: none). */
static unsigned long keysym(unsigned char vk) {
    switch (vk) {
    case 0x08: return 0xFF08;                         /* VK_BACK */
    case 0x09: return 0xFF09;                         /* VK_TAB */
    case 0x0D: return 0xFF0D;                         /* VK_RETURN */
    case 0x10: case 0xA0: return 0xFFE1;              /* VK_SHIFT, VK_LSHIFT */
    case 0xA1: return 0xFFE2;                         /* VK_RSHIFT */
    case 0x14: return 0xFFE5;                         /* VK_CAPITAL */
    case 0x1B: return 0xFF1B;                         /* VK_ESCAPE */
    case 0x20: return 0x20;                           /* VK_SPACE */
    case 0x25: case 0x26: case 0x27: case 0x28: return 0xFF51 + (vk - 0x25); /* arrows */
    case 0x2E: return 0xFFFF;                         /* VK_DELETE */
    }
    if (vk >= '0' && vk <= '9') return vk;
    if (vk >= 'A' && vk <= 'Z') return vk - 'A' + 'a';
    if (vk >= 0x70 && vk <= 0x7B) return 0xFFBE + (vk - 0x70); /* F1..F12 */
    return 0;
}

void keybd_event(unsigned char vk, unsigned char scan, int flags, intptr_t extra) {
    static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
    unsigned long ks = keysym(vk);
    if (!ks) return;
    pthread_mutex_lock(&lock);
    if (load()) {
        unsigned code = pXKeysymToKeycode(display, ks);
        if (code) {
            pXTestFakeKeyEvent(display, code, (flags & KEYEVENTF_KEYUP) ? 0 : 1, 0);
            pXFlush(display);
        }
    }
    pthread_mutex_unlock(&lock);
}
