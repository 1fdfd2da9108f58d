/* Stand-in for the Windows CE file system and clock of the unit (part of the Windows CE stand-in).
 * Preloaded (LD_PRELOAD) into the programs, it maps the unit's paths onto one folder, the unit's root
 * (environment UNIT_ROOT): "\NANDFlash\ac\x" and root-relative "NANDFlash\ac\x" become
 * <root>/NANDFlash/ac/x; names are matched without regard to case, as on CE. Paths without a
 * backslash outside the root are left alone, so the rest of the system is untouched, except "/Server/x"
 * and the like (the unit's top folders, when this machine has no such path: Mono's spelling of "\Server\x").
 * The unit's clock is this machine's clock plus an offset kept in <root>/.ce/clock (seconds), which the
 * coredll stand-in's SetLocalTime writes: the machine's own clock is never set.
 * Without UNIT_ROOT the library does nothing. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <sys/statvfs.h>
#include <sys/types.h>
#include <time.h>
#include <unistd.h>
#include <utime.h>

static char root[PATH_MAX];
static size_t rootlen;

static char seen_env[PATH_MAX];

/* The root follows UNIT_ROOT, which a test may change while the process runs. */
static void unitfs_root(void) {
    const char *r = getenv("UNIT_ROOT");
    if (!r || !*r) { rootlen = 0; seen_env[0] = 0; return; }
    if (rootlen && strcmp(r, seen_env) == 0) return;
    snprintf(seen_env, sizeof seen_env, "%s", r);
    static char *(*real_rp)(const char *, char *);
    if (!real_rp) real_rp = dlsym(RTLD_NEXT, "realpath");
    rootlen = real_rp(r, root) ? strlen(root) : 0;
}

#define REAL(ret, name, ...) \
    static ret (*real_##name)(__VA_ARGS__); \
    if (!real_##name) real_##name = dlsym(RTLD_NEXT, #name);

static DIR *(*sys_opendir)(const char *);
static int (*sys_lstat)(const char *, struct stat *);

static int exists(const char *p) {
    struct stat st;
    if (!sys_lstat) sys_lstat = dlsym(RTLD_NEXT, "lstat");
    return sys_lstat(p, &st) == 0;
}

/* Resolves each component below the root without regard to case (first existing match wins). */
static void fold_case(char *p) {
    if (!sys_opendir) sys_opendir = dlsym(RTLD_NEXT, "opendir");
    if (exists(p)) return;
    char *s = p + rootlen;
    while (*s == '/') s++;
    while (*s) {
        char *e = strchr(s, '/');
        char save = 0;
        if (e) { save = *e; *e = 0; }
        if (!exists(p)) {
            char *slash = s - 1;
            *slash = 0;
            DIR *d = sys_opendir(*p ? p : "/");
            *slash = '/';
            int found = 0;
            if (d) {
                struct dirent *de;
                while ((de = readdir(d))) {
                    if (strlen(de->d_name) == strlen(s) && strcasecmp(de->d_name, s) == 0) {
                        memcpy(s, de->d_name, strlen(s));
                        found = 1;
                        break;
                    }
                }
                closedir(d);
            }
            if (!found) { if (e) *e = save; return; }
        }
        if (!e) return;
        *e = save;
        s = e + 1;
        while (*s == '/') s++;
    }
}

/* "/Server/x": a unit path whose backslashes were already turned into slashes (Mono does so for a
 * program to start), when its first folder is one of the unit's and the machine has no such path. */
static int unit_top(const char *p) {
    static const char *const top[] = {"NANDFlash", "SDMemory", "USBDisk", "Server", "Windows"};
    const char *e = strchr(p + 1, '/');
    size_t n = e ? (size_t)(e - p - 1) : strlen(p + 1);
    for (size_t i = 0; i < sizeof top / sizeof top[0]; i++)
        if (strlen(top[i]) == n && strncasecmp(p + 1, top[i], n) == 0) return !exists(p);
    return 0;
}

/* Returns the mapped path in buf, or the path itself when it is not the unit's. */
static const char *map(const char *path, char *buf) {
    unitfs_root();
    if (!rootlen || path == NULL) return path;
    const char *f = strstr(path, "file:");
    if (f) { path = f + 5; while (path[0] == '/' && path[1] == '/') path++; }
    const char *bs = strchr(path, '\\');
    if (bs) {
        /* the component that holds the first backslash */
        const char *start = bs;
        while (start > path && start[-1] != '/') start--;
        char cwd[PATH_MAX];
        size_t plen = start > path ? (size_t)(start - path - 1) : 0;
        int rooted = start[0] == '\\' || start == path ||
                     (getcwd(cwd, sizeof cwd) && strlen(cwd) == plen && strncmp(cwd, path, plen) == 0);
        size_t n = rooted ? snprintf(buf, PATH_MAX, "%s/%s", root, start) : snprintf(buf, PATH_MAX, "%s", path);
        if (n >= PATH_MAX) return path;
        for (char *c = buf; *c; c++) if (*c == '\\') *c = '/';
        if (!rooted && strncmp(buf, root, rootlen) != 0) {
            if (buf[0] != '/' || !unit_top(buf)) return buf;
            char tmp[PATH_MAX];
            snprintf(tmp, sizeof tmp, "%s", buf);
            if ((size_t)snprintf(buf, PATH_MAX, "%s%s", root, tmp) >= PATH_MAX) return path;
        }
    } else if (strncmp(path, root, rootlen) == 0 && (path[rootlen] == '/' || !path[rootlen])) {
        snprintf(buf, PATH_MAX, "%s", path);
    } else if (path[0] == '/' && unit_top(path)) {
        if ((size_t)snprintf(buf, PATH_MAX, "%s%s", root, path) >= PATH_MAX) return path;
    } else {
        return path;
    }
    /* collapse repeated slashes */
    char *w = buf + 1;
    for (char *r = buf + 1; *r; r++) if (!(*r == '/' && w[-1] == '/')) *w++ = *r;
    *w = 0;
    fold_case(buf);
    return buf;
}

#define P1(ret, name, T1) ret name(const char *p, T1 a) { REAL(ret, name, const char *, T1); char b[PATH_MAX]; return real_##name(map(p, b), a); }
#define P0(ret, name) ret name(const char *p) { REAL(ret, name, const char *); char b[PATH_MAX]; return real_##name(map(p, b)); }
#define P2(ret, name, T1, T2) ret name(const char *p, T1 a, T2 c) { REAL(ret, name, const char *, T1, T2); char b[PATH_MAX]; return real_##name(map(p, b), a, c); }
#define PP(ret, name) ret name(const char *p, const char *q) { REAL(ret, name, const char *, const char *); char b[PATH_MAX], c[PATH_MAX]; return real_##name(map(p, b), map(q, c)); }
#define XS(name) int name(int v, const char *p, struct stat *s) { REAL(int, name, int, const char *, struct stat *); char b[PATH_MAX]; return real_##name(v, map(p, b), s); }

int open(const char *p, int f, ...) {
    REAL(int, open, const char *, int, ...); char b[PATH_MAX];
    mode_t m = 0; if (f & (O_CREAT | O_TMPFILE)) { va_list ap; va_start(ap, f); m = va_arg(ap, int); va_end(ap); }
    return real_open(map(p, b), f, m);
}
int open64(const char *p, int f, ...) {
    REAL(int, open64, const char *, int, ...); char b[PATH_MAX];
    mode_t m = 0; if (f & (O_CREAT | O_TMPFILE)) { va_list ap; va_start(ap, f); m = va_arg(ap, int); va_end(ap); }
    return real_open64(map(p, b), f, m);
}
int openat(int d, const char *p, int f, ...) {
    REAL(int, openat, int, const char *, int, ...); char b[PATH_MAX];
    mode_t m = 0; if (f & (O_CREAT | O_TMPFILE)) { va_list ap; va_start(ap, f); m = va_arg(ap, int); va_end(ap); }
    const char *q = map(p, b); return real_openat(q != p ? AT_FDCWD : d, q, f, m);
}
int openat64(int d, const char *p, int f, ...) {
    REAL(int, openat64, int, const char *, int, ...); char b[PATH_MAX];
    mode_t m = 0; if (f & (O_CREAT | O_TMPFILE)) { va_list ap; va_start(ap, f); m = va_arg(ap, int); va_end(ap); }
    const char *q = map(p, b); return real_openat64(q != p ? AT_FDCWD : d, q, f, m);
}
int __open_2(const char *p, int f) { REAL(int, __open_2, const char *, int); char b[PATH_MAX]; return real___open_2(map(p, b), f); }
int __open64_2(const char *p, int f) { REAL(int, __open64_2, const char *, int); char b[PATH_MAX]; return real___open64_2(map(p, b), f); }
P1(int, creat, mode_t)
P1(int, creat64, mode_t)
P1(FILE *, fopen, const char *)
P1(FILE *, fopen64, const char *)
P2(FILE *, freopen, const char *, FILE *)
P1(int, stat, struct stat *)
P1(int, lstat, struct stat *)
P1(int, stat64, struct stat64 *)
P1(int, lstat64, struct stat64 *)
XS(__xstat)
XS(__lxstat)
int __xstat64(int v, const char *p, struct stat64 *s) { REAL(int, __xstat64, int, const char *, struct stat64 *); char b[PATH_MAX]; return real___xstat64(v, map(p, b), s); }
int __lxstat64(int v, const char *p, struct stat64 *s) { REAL(int, __lxstat64, int, const char *, struct stat64 *); char b[PATH_MAX]; return real___lxstat64(v, map(p, b), s); }
int fstatat(int d, const char *p, struct stat *s, int f) { REAL(int, fstatat, int, const char *, struct stat *, int); char b[PATH_MAX]; const char *q = map(p, b); return real_fstatat(q != p ? AT_FDCWD : d, q, s, f); }
int fstatat64(int d, const char *p, struct stat64 *s, int f) { REAL(int, fstatat64, int, const char *, struct stat64 *, int); char b[PATH_MAX]; const char *q = map(p, b); return real_fstatat64(q != p ? AT_FDCWD : d, q, s, f); }
int statx(int d, const char *p, int f, unsigned int m, struct statx *s) { REAL(int, statx, int, const char *, int, unsigned int, struct statx *); char b[PATH_MAX]; const char *q = map(p, b); return real_statx(q != p ? AT_FDCWD : d, q, f, m, s); }
P1(int, access, int)
P1(int, euidaccess, int)
P1(int, eaccess, int)
int faccessat(int d, const char *p, int m, int f) { REAL(int, faccessat, int, const char *, int, int); char b[PATH_MAX]; const char *q = map(p, b); return real_faccessat(q != p ? AT_FDCWD : d, q, m, f); }
P0(DIR *, opendir)
P1(int, mkdir, mode_t)
P0(int, rmdir)
P0(int, unlink)
int unlinkat(int d, const char *p, int f) { REAL(int, unlinkat, int, const char *, int); char b[PATH_MAX]; const char *q = map(p, b); return real_unlinkat(q != p ? AT_FDCWD : d, q, f); }
int mkdirat(int d, const char *p, mode_t m) { REAL(int, mkdirat, int, const char *, mode_t); char b[PATH_MAX]; const char *q = map(p, b); return real_mkdirat(q != p ? AT_FDCWD : d, q, m); }
PP(int, rename)
PP(int, link)
PP(int, symlink)
int renameat(int d1, const char *p, int d2, const char *q) { REAL(int, renameat, int, const char *, int, const char *); char b[PATH_MAX], c[PATH_MAX]; const char *x = map(p, b), *y = map(q, c); return real_renameat(x != p ? AT_FDCWD : d1, x, y != q ? AT_FDCWD : d2, y); }
int renameat2(int d1, const char *p, int d2, const char *q, unsigned int f) { REAL(int, renameat2, int, const char *, int, const char *, unsigned int); char b[PATH_MAX], c[PATH_MAX]; const char *x = map(p, b), *y = map(q, c); return real_renameat2(x != p ? AT_FDCWD : d1, x, y != q ? AT_FDCWD : d2, y, f); }
P2(ssize_t, readlink, char *, size_t)
P1(char *, realpath, char *)
P0(int, chdir)
P1(int, chmod, mode_t)
P2(int, chown, uid_t, gid_t)
P2(int, lchown, uid_t, gid_t)
P1(int, utime, const struct utimbuf *)
int utimes(const char *p, const struct timeval t[2]) { REAL(int, utimes, const char *, const struct timeval *); char b[PATH_MAX]; return real_utimes(map(p, b), t); }
int utimensat(int d, const char *p, const struct timespec t[2], int f) { REAL(int, utimensat, int, const char *, const struct timespec *, int); char b[PATH_MAX]; const char *q = map(p, b); return real_utimensat(q != p ? AT_FDCWD : d, q, t, f); }
P1(int, truncate, off_t)
P1(int, truncate64, off64_t)
P1(int, statvfs, struct statvfs *)
P1(int, statvfs64, struct statvfs64 *)

/* ---- the unit's clock ---- */
static long clock_offset(void) {
    static long offset; static time_t checked; static struct timespec seen;
    unitfs_root();
    if (!rootlen) return 0;
    static int (*real_cg)(clockid_t, struct timespec *);
    if (!real_cg) real_cg = dlsym(RTLD_NEXT, "clock_gettime");
    struct timespec now; real_cg(CLOCK_MONOTONIC, &now);
    if (checked && now.tv_sec == checked) return offset;
    checked = now.tv_sec;
    char p[PATH_MAX + 16]; snprintf(p, sizeof p, "%s/.ce/clock", root);
    struct stat st;
    if (!sys_lstat) sys_lstat = dlsym(RTLD_NEXT, "lstat");
    if (sys_lstat(p, &st) != 0) { offset = 0; return 0; }
    if (st.st_mtim.tv_sec == seen.tv_sec && st.st_mtim.tv_nsec == seen.tv_nsec) return offset;
    seen = st.st_mtim;
    static FILE *(*real_fo)(const char *, const char *);
    if (!real_fo) real_fo = dlsym(RTLD_NEXT, "fopen");
    FILE *f = real_fo(p, "r");
    if (f) { if (fscanf(f, "%ld", &offset) != 1) offset = 0; fclose(f); }
    return offset;
}
int clock_gettime(clockid_t c, struct timespec *t) {
    REAL(int, clock_gettime, clockid_t, struct timespec *);
    int r = real_clock_gettime(c, t);
    if (r == 0 && (c == CLOCK_REALTIME || c == CLOCK_REALTIME_COARSE)) t->tv_sec += clock_offset();
    return r;
}
int gettimeofday(struct timeval *restrict tv, void *restrict tz) {
    REAL(int, gettimeofday, struct timeval *, void *);
    int r = real_gettimeofday(tv, tz);
    if (r == 0) tv->tv_sec += clock_offset();
    return r;
}
time_t time(time_t *t) {
    struct timespec ts; clock_gettime(CLOCK_REALTIME, &ts);
    if (t) *t = ts.tv_sec;
    return ts.tv_sec;
}
