/* Stand-in for Windows CE's coredll: the functions that the three programs call, nothing else.
 * Windows and messages: a window is a registry entry (a file named w<hwnd> in the message folder, holding
 * the owner's pid and the window's title); every process that owns windows reads one Unix datagram
 * socket (p<pid>.sock) there, from a managed thread of the MessageWindow stand-in. PostMessage and
 * SendMessage send a datagram (WM_COPYDATA carries its data along); HWND_BROADCAST reaches every window.
 * RegisterWindowMessage derives the id from the name, so it is the same in every process.
 * The shell, the display, power, keyboard and network adapter calls are plain: they report success and
 * change nothing on this machine. The clock (SetLocalTime) moves only the unit's clock offset, kept in
 * <unit root>/.ce/clock and applied by the file-system stand-in (stubs/unitfs). */
#define _GNU_SOURCE
#include "coredll.h"
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <pthread.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define WM_CLOSE 0x10
#define WM_COPYDATA 74
#define MAXDATA 65000

typedef struct { int32_t hwnd, msg; int64_t wparam, lparam; int32_t dwData, datalen; } packet_hdr;
typedef struct { int32_t dwData, cbData; void *lpData; } COPYDATASTRUCT;

static char rootbuf[PATH_MAX], msgdir[PATH_MAX];
static int sock = -1;
static int nextwin = 1;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* A string from managed code: UTF-8 (Declare ... As String) or UTF-16 (Unicode declarations). */
static void get_str(const void *p, char *out, size_t n) {
    const unsigned char *s = p;
    size_t i = 0;
    if (!p) { out[0] = 0; return; }
    if (s[0] && !s[1]) { for (; i + 1 < n && (s[2 * i] || s[2 * i + 1]); i++) out[i] = s[2 * i]; }
    else { for (; i + 1 < n && s[i]; i++) out[i] = s[i]; }
    out[i] = 0;
}

const char *stub_UnitRoot(void) {
    const char *r = getenv("UNIT_ROOT");
    if (!r || !*r) { if (!getcwd(rootbuf, sizeof rootbuf)) strcpy(rootbuf, "."); return rootbuf; }
    if (!realpath(r, rootbuf)) snprintf(rootbuf, sizeof rootbuf, "%s", r);
    return rootbuf;
}

static const char *dir(void) {
    if (!msgdir[0]) {
        const char *d = getenv("CE_MSGDIR");
        if (d && *d) snprintf(msgdir, sizeof msgdir, "%s", d);
        else {
            unsigned h = 2166136261u;
            for (const char *c = stub_UnitRoot(); *c; c++) h = (h ^ (unsigned char)*c) * 16777619u;
            snprintf(msgdir, sizeof msgdir, "/tmp/ce-%u-%08x", (unsigned)getuid(), h);
        }
        mkdir(msgdir, 0700);
    }
    return msgdir;
}

static void sock_path(int pid, struct sockaddr_un *a) {
    memset(a, 0, sizeof *a);
    a->sun_family = AF_UNIX;
    snprintf(a->sun_path, sizeof a->sun_path, "%s/p%d.sock", dir(), pid);
}

static int own_socket(void) {
    pthread_mutex_lock(&lock);
    if (sock < 0) {
        struct sockaddr_un a;
        sock_path(getpid(), &a);
        unlink(a.sun_path);
        int s = socket(AF_UNIX, SOCK_DGRAM | SOCK_CLOEXEC, 0);
        int size = 1 << 20;
        setsockopt(s, SOL_SOCKET, SO_RCVBUF, &size, sizeof size);
        /* A wait ends now and then, so that the runtime can stop the listening thread when the program ends. */
        struct timeval wait = { 0, 250000 };
        setsockopt(s, SOL_SOCKET, SO_RCVTIMEO, &wait, sizeof wait);
        if (s >= 0 && bind(s, (struct sockaddr *)&a, sizeof a) == 0) sock = s;
        else if (s >= 0) close(s);
    }
    pthread_mutex_unlock(&lock);
    return sock;
}

static int alive(int pid) { return pid > 0 && (kill(pid, 0) == 0 || errno == EPERM); }

static void win_file(int hwnd, char *p, size_t n) { snprintf(p, n, "%s/w%d", dir(), hwnd); }

/* Reads a window entry; returns its pid, or 0 when there is no such live window. */
static int win_read(int hwnd, char *title, size_t n) {
    char p[PATH_MAX + 32], line[1024];
    win_file(hwnd, p, sizeof p);
    FILE *f = fopen(p, "r");
    if (!f) return 0;
    int pid = 0;
    if (!fgets(line, sizeof line, f)) line[0] = 0;
    fclose(f);
    char *tab = strchr(line, '\t');
    if (!tab) return 0;
    *tab = 0;
    pid = atoi(line);
    char *nl = strchr(tab + 1, '\n');
    if (nl) *nl = 0;
    if (title) snprintf(title, n, "%s", tab + 1);
    if (!alive(pid)) { unlink(p); return 0; }
    return pid;
}

static void win_write(int hwnd, const char *title) {
    char p[PATH_MAX + 32], tmp[PATH_MAX + 40];
    win_file(hwnd, p, sizeof p);
    snprintf(tmp, sizeof tmp, "%s.tmp", p);
    FILE *f = fopen(tmp, "w");
    if (!f) return;
    fprintf(f, "%d\t%s\n", getpid(), title ? title : "");
    fclose(f);
    rename(tmp, p);
}

int stub_RegisterWindow(const char *title) {
    own_socket();
    pthread_mutex_lock(&lock);
    int hwnd = (getpid() << 8) | (nextwin++ & 0xFF);
    pthread_mutex_unlock(&lock);
    win_write(hwnd, title);
    return hwnd;
}

int stub_SetWindowText(int hwnd, const char *title) { win_write(hwnd, title); return 1; }

void stub_UnregisterWindow(int hwnd) {
    char p[PATH_MAX + 32];
    win_file(hwnd, p, sizeof p);
    unlink(p);
}

/* Waits up to 250 ms for a message to this process. Returns the data length (-1 for none), -3 when none
 * came in that time, or -2. */
int stub_WaitMessage(int32_t *hwnd, int32_t *msg, int64_t *wparam, int64_t *lparam, int32_t *dwData,
                     unsigned char *data, int size) {
    static unsigned char buf[sizeof(packet_hdr) + MAXDATA];
    int s = own_socket();
    if (s < 0) return -2;
    ssize_t n = recv(s, buf, sizeof buf, 0);
    if (n < 0 && (errno == EAGAIN || errno == EWOULDBLOCK || errno == EINTR)) return -3;
    if (n < (ssize_t)sizeof(packet_hdr)) return -2;
    packet_hdr h;
    memcpy(&h, buf, sizeof h);
    *hwnd = h.hwnd; *msg = h.msg; *wparam = h.wparam; *lparam = h.lparam; *dwData = h.dwData;
    if (h.datalen < 0) return -1;
    int len = h.datalen < size ? h.datalen : size;
    memcpy(data, buf + sizeof h, len);
    return len;
}

static int send_to(int pid, int hwnd, int msg, intptr_t wp, intptr_t lp) {
    unsigned char buf[sizeof(packet_hdr) + MAXDATA];
    packet_hdr h = { hwnd, msg, wp, lp, 0, -1 };
    size_t len = sizeof h;
    if (msg == WM_COPYDATA && lp) {
        COPYDATASTRUCT *c = (COPYDATASTRUCT *)lp;
        h.dwData = c->dwData;
        h.datalen = c->cbData > MAXDATA ? MAXDATA : (c->cbData < 0 ? 0 : c->cbData);
        if (h.datalen && c->lpData) memcpy(buf + sizeof h, c->lpData, h.datalen);
        len += h.datalen;
        h.lparam = 0;
    }
    memcpy(buf, &h, sizeof h);
    struct sockaddr_un a;
    sock_path(pid, &a);
    int s = socket(AF_UNIX, SOCK_DGRAM | SOCK_CLOEXEC, 0);
    if (s < 0) return 0;
    /* A reader that is slow to drain its queue gets a second before the message is dropped. */
    ssize_t r = -1;
    for (int i = 0; i < 100; i++) {
        r = sendto(s, buf, len, MSG_DONTWAIT, (struct sockaddr *)&a, sizeof a);
        if (r >= 0 || errno != EAGAIN) break;
        usleep(10000);
    }
    close(s);
    return r == (ssize_t)len;
}

/* Every live process that owns windows. */
static int owners(int *pids, int max) {
    int n = 0;
    DIR *d = opendir(dir());
    if (!d) return 0;
    struct dirent *e;
    while ((e = readdir(d)) && n < max) {
        int pid;
        if (sscanf(e->d_name, "p%d.sock", &pid) == 1 && strstr(e->d_name, ".sock")) {
            if (alive(pid)) pids[n++] = pid;
            else { char p[PATH_MAX + 300]; snprintf(p, sizeof p, "%s/%s", dir(), e->d_name); unlink(p); }
        }
    }
    closedir(d);
    return n;
}

static intptr_t deliver(intptr_t hwnd, intptr_t msg, intptr_t wp, intptr_t lp) {
    if ((hwnd & 0xFFFFFFFF) == HWND_BROADCAST) {
        int pids[256], n = owners(pids, 256);
        for (int i = 0; i < n; i++) send_to(pids[i], HWND_BROADCAST, (int)msg, wp, lp);
        return 1;
    }
    int pid = win_read((int)hwnd, NULL, 0);
    if (!pid) return 0;
    return send_to(pid, (int)hwnd, (int)msg, wp, lp);
}

intptr_t PostMessage(intptr_t hwnd, intptr_t msg, intptr_t wp, intptr_t lp) { return deliver(hwnd, msg, wp, lp); }
intptr_t PostMessageW(intptr_t hwnd, intptr_t msg, intptr_t wp, intptr_t lp) { return deliver(hwnd, msg, wp, lp); }
intptr_t SendMessage(intptr_t hwnd, intptr_t msg, intptr_t wp, intptr_t lp) { return deliver(hwnd, msg, wp, lp); }
intptr_t SendMessageW(intptr_t hwnd, intptr_t msg, intptr_t wp, intptr_t lp) { return deliver(hwnd, msg, wp, lp); }

int stub_PostSelf(unsigned int msg, intptr_t wparam, intptr_t lparam) {
    own_socket();
    return send_to(getpid(), HWND_BROADCAST, (int)msg, wparam, lparam);
}

unsigned int RegisterWindowMessage(const char *name) {
    char s[512];
    get_str(name, s, sizeof s);
    unsigned h = 2166136261u;
    for (char *c = s; *c; c++) h = (h ^ (unsigned char)*c) * 16777619u;
    return 0xC000 + h % 0x3FFF;
}
unsigned int RegisterWindowMessageW(const void *name) { return RegisterWindowMessage(name); }

intptr_t FindWindow(const void *cls, const void *title) {
    char want[512], have[1024];
    if (!title) return 0;
    get_str(title, want, sizeof want);
    DIR *d = opendir(dir());
    if (!d) return 0;
    struct dirent *e;
    intptr_t found = 0;
    while ((e = readdir(d))) {
        int hwnd;
        char extra;
        if (sscanf(e->d_name, "w%d%c", &hwnd, &extra) != 1) continue;
        if (win_read(hwnd, have, sizeof have) && strcmp(have, want) == 0) { found = hwnd; break; }
    }
    closedir(d);
    return found;
}
intptr_t FindWindowW(const void *cls, const void *title) { return FindWindow(cls, title); }

intptr_t IsWindow(intptr_t hwnd) { return hwnd && win_read((int)hwnd, NULL, 0) ? 1 : 0; }

/* The thread id of a window is its owner's pid; lpdwProcessId, when given, gets the pid too. */
intptr_t GetWindowThreadProcessId(intptr_t hwnd, int32_t *pid) {
    int p = hwnd ? win_read((int)hwnd, NULL, 0) : 0;
    if (pid) *pid = p;
    return p;
}

/* A process handle is the pid itself. */
intptr_t OpenProcess(intptr_t access, intptr_t inherit, intptr_t pid) { return alive((int)pid) ? pid : 0; }
intptr_t WaitForSingleObject(intptr_t h, intptr_t ms) {
    if (!h) return 0xFFFFFFFF;
    long waited = 0, limit = (int32_t)ms;
    while (alive((int)h)) {
        if (limit >= 0 && waited >= limit) return 0x102; /* WAIT_TIMEOUT */
        usleep(50000); waited += 50;
    }
    return 0;
}
intptr_t TerminateProcess(intptr_t h, intptr_t code) { return h && kill((int)h, SIGTERM) == 0; }
intptr_t CloseHandle(intptr_t h) { return 1; }

/* ---- shell, display, input, power: plain ---- */
int EnableWindow(intptr_t h, int e) { return 1; }
int SetForegroundWindow(intptr_t h) { return 1; }
int MoveWindow(intptr_t h, int x, int y, int w, int hh, int r) { return 1; }
typedef struct { int32_t l, t, r, b; } RECT;
int SetRect(RECT *r, int l, int t, int rr, int b) { r->l = l; r->t = t; r->r = rr; r->b = b; return 1; }
int GetWindowRect(intptr_t h, RECT *r) { r->l = 0; r->t = 0; r->r = 800; r->b = 480; return 1; }
int SystemParametersInfo(int a, int b, void *c, int d) { return 1; }
int SetCursorPos(int x, int y) { return 1; }
short GetKeyState(int vk) { return 0; }
short GetAsyncKeyState(int vk) { return 0; }
unsigned int NotifyWinUserSystem(unsigned int v) { return 0; }
int SipGetInfo(void *i) { return 0; }
int SipSetInfo(void *i) { return 0; }
int SipStatus(void) { return 0; }
int SipShowIM(int f) { return 1; }
int AddFontResource(const char *f) { return 1; }
int RemoveFontResource(const char *f) { return 1; }
int SetSystemPowerState(const char *s, int f, int o) { return 0; }
int AlphaBlend(intptr_t d, int x, int y, int w, int h, intptr_t s, int sx, int sy, int sw, int sh, int32_t bf) { return 0; }

/* ---- memory ---- */
intptr_t LocalAlloc(int flags, int bytes) { return (intptr_t)calloc(1, bytes > 0 ? bytes : 1); }
intptr_t LocalFree(intptr_t p) { free((void *)p); return 0; }

/* ---- libraries: the unit's resource (string) libraries, see library.c ---- */

/* ---- the network adapter (NDS0:) and other devices: plain ---- */
intptr_t CreateFile(const void *name, int access, int share, intptr_t sa, int disp, int flags, intptr_t tmpl) {
    char s[PATH_MAX];
    get_str(name, s, sizeof s);
    return strchr(s, ':') ? 0x4E445330 : -1;
}
int DeviceIoControl(intptr_t h, int code, const void *in, int inlen, void *out, int outlen, int32_t *ret, intptr_t ov) {
    if (ret) *ret = 0;
    return h == 0x4E445330;
}

/* ---- versions ---- */
typedef struct {
    int32_t size, major, minor, build, platform;
    uint16_t csd[128];
} OSVERSIONINFO;
int GetVersionEx(OSVERSIONINFO *v) {
    v->major = 6; v->minor = 0; v->build = 0; v->platform = 3; /* VER_PLATFORM_WIN32_CE */
    memset(v->csd, 0, sizeof v->csd);
    return 1;
}
int GetVersionExW(OSVERSIONINFO *v) { return GetVersionEx(v); }

/* The fixed part of a file's version resource (VS_FIXEDFILEINFO), found by its signature. */
static int fixed_info(const void *name, unsigned char out[52]) {
    char s[PATH_MAX];
    get_str(name, s, sizeof s);
    FILE *f = fopen(s, "rb");
    if (!f) return 0;
    static unsigned char buf[1 << 16];
    size_t n, keep = 0;
    long pos = 0;
    int ok = 0;
    while ((n = fread(buf + keep, 1, sizeof buf - keep, f)) > 0 && !ok) {
        n += keep;
        for (size_t i = 0; i + 52 <= n; i++)
            if (buf[i] == 0xBD && buf[i + 1] == 0x04 && buf[i + 2] == 0xEF && buf[i + 3] == 0xFE) { memcpy(out, buf + i, 52); ok = 1; break; }
        keep = n < 52 ? n : 52;
        memmove(buf, buf + n - keep, keep);
        pos += n;
    }
    fclose(f);
    return ok;
}
int GetFileVersionInfoSize(const void *name, int32_t *h) { unsigned char b[52]; if (h) *h = 0; return fixed_info(name, b) ? 52 : 0; }
int GetFileVersionInfo(const void *name, int h, int size, void *data) {
    unsigned char b[52];
    if (size < 52 || !fixed_info(name, b)) return 0;
    memcpy(data, b, 52);
    return 1;
}
int VerQueryValue(void *block, const void *sub, void **out, uint32_t *len) {
    char s[64];
    get_str(sub, s, sizeof s);
    if (s[0] != '\\') return 0;
    *out = block; *len = 52;
    return 1;
}

/* ---- the unit's clock ---- */
typedef struct { uint16_t year, month, dow, day, hour, minute, second, ms; } SYSTEMTIME;
int SetLocalTime(const SYSTEMTIME *t) {
    struct tm tm = {0};
    tm.tm_year = t->year - 1900; tm.tm_mon = t->month - 1; tm.tm_mday = t->day;
    tm.tm_hour = t->hour; tm.tm_min = t->minute; tm.tm_sec = t->second; tm.tm_isdst = -1;
    time_t want = mktime(&tm);
    if (want == (time_t)-1) return 0;
    char p[PATH_MAX + 32];
    snprintf(p, sizeof p, "%s/.ce", stub_UnitRoot());
    mkdir(p, 0755);
    strcat(p, "/clock");
    long offset = 0;
    FILE *f = fopen(p, "r");
    if (f) { if (fscanf(f, "%ld", &offset) != 1) offset = 0; fclose(f); }
    time_t now = time(NULL) - offset; /* time() already carries the offset when the clock stand-in is loaded */
    if (!getenv("LD_PRELOAD") || !strstr(getenv("LD_PRELOAD"), "unitfs")) now = time(NULL);
    f = fopen(p, "w");
    if (!f) return 0;
    fprintf(f, "%ld\n", (long)(want - now));
    fclose(f);
    return 1;
}
int SetSystemTime(const SYSTEMTIME *t) { return SetLocalTime(t); }
