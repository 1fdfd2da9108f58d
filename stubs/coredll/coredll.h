/* Stand-in for Windows CE's coredll: functions that the other native stand-ins call. */
#ifndef COREDLL_STUB_H
#define COREDLL_STUB_H
#include <stdint.h>
#define HWND_BROADCAST 0xFFFF
/* Same id for the same name in every process. */
unsigned int RegisterWindowMessage(const char *name);
/* Posts a message to a window (hwnd from FindWindow/MessageWindow), or to every window with HWND_BROADCAST. */
intptr_t PostMessage(intptr_t hwnd, intptr_t msg, intptr_t wparam, intptr_t lparam);
/* Posts a message to every MessageWindow of this process only (what a device library does for its host). */
int stub_PostSelf(unsigned int msg, intptr_t wparam, intptr_t lparam);
/* The unit's root folder (UNIT_ROOT, else the current directory). */
const char *stub_UnitRoot(void);
#endif
