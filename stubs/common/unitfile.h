/* Shared helpers of the native stand-ins (1234YFlib, 1234YF_io, 1234WFlib, ecolddbCE): the unit's root
 * folder, the mapping of the unit's paths onto it, and small "key=value" state files kept there.
 * Header only (static functions), so each library builds from its own folder's *.c files. */
#ifndef UNITFILE_H
#define UNITFILE_H
#define _GNU_SOURCE
#include <dirent.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

/* Names and values are cut to the fixed buffers of the stand-ins (paths to PATH_MAX): cutting is meant. */
#pragma GCC diagnostic ignored "-Wformat-truncation"

/* The unit's root: environment UNIT_ROOT if set, else the current directory. */
static const char *uf_root(void) {
    static __thread char buf[PATH_MAX];
    const char *r = getenv("UNIT_ROOT");
    if (r && *r) {
        if (!realpath(r, buf)) snprintf(buf, sizeof buf, "%s", r);
    } else if (!getcwd(buf, sizeof buf)) strcpy(buf, ".");
    return buf;
}

/* Matches each component of an absolute Linux path without regard to case, as the CE file system does;
 * components that do not exist yet are kept as written (so new files get the caller's spelling). */
static void uf_fold_case(char *p) {
    char out[PATH_MAX] = "";
    char *save = NULL, *copy = strdup(p), *tok;
    size_t len = 0;
    int missing = 0;
    if (!copy) return;
    for (tok = strtok_r(copy, "/", &save); tok; tok = strtok_r(NULL, "/", &save)) {
        char name[NAME_MAX + 1];
        snprintf(name, sizeof name, "%s", tok);
        if (!missing) {
            char test[PATH_MAX];
            struct stat st;
            snprintf(test, sizeof test, "%s/%s", out, name);
            if (stat(test, &st) != 0) {
                DIR *d = opendir(len ? out : "/");
                struct dirent *e;
                int found = 0;
                while (d && (e = readdir(d)))
                    if (strcasecmp(e->d_name, name) == 0) { snprintf(name, sizeof name, "%s", e->d_name); found = 1; break; }
                if (d) closedir(d);
                if (!found) missing = 1;
            }
        }
        if (len + strlen(name) + 2 >= sizeof out) break;
        out[len++] = '/';
        strcpy(out + len, name);
        len += strlen(name);
    }
    free(copy);
    if (len) strcpy(p, out);
}

/* Maps a file name as the programs pass it onto this machine:
 *  "/x/y"             a path of this machine, kept ("/x/y\\z" too: the programs add "\\" to their folder);
 *  "\NANDFlash\ac\x"  a unit path: <root>/NANDFlash/ac/x;
 *  "NANDFlash\ac\x"   relative, with a folder: <root>/NANDFlash/ac/x;
 *  "x.ini"            a bare name: <root>/<bare_dir>/x.ini (bare_dir NULL or "": <root>/x.ini). */
static void uf_map(const char *name, const char *bare_dir, char *out, size_t n) {
    char tmp[PATH_MAX];
    size_t i;
    if (!name) name = "";
    snprintf(tmp, sizeof tmp, "%s", name);
    int has_dir = strchr(tmp, '\\') != NULL || strchr(tmp, '/') != NULL;
    for (i = 0; tmp[i]; i++) if (tmp[i] == '\\') tmp[i] = '/';
    if (name[0] == '/') { snprintf(out, n, "%s", tmp); uf_fold_case(out); return; }
    const char *rel = tmp;
    while (*rel == '/') rel++;
    if (!has_dir && bare_dir && *bare_dir) snprintf(out, n, "%s/%s/%s", uf_root(), bare_dir, rel);
    else snprintf(out, n, "%s/%s", uf_root(), rel);
    uf_fold_case(out);
}

/* <root>/<name> for the stand-ins' own files. */
static void uf_path(const char *name, char *out, size_t n) { snprintf(out, n, "%s/%s", uf_root(), name); }

static void uf_trim(char *s) {
    size_t l = strlen(s);
    while (l && (s[l - 1] == '\n' || s[l - 1] == '\r' || s[l - 1] == ' ' || s[l - 1] == '\t')) s[--l] = 0;
    size_t b = strspn(s, " \t");
    if (b) memmove(s, s + b, strlen(s + b) + 1);
}

/* Reads "key=value" from a state file (lines starting with '#' are comments). 1 if found. */
static int uf_get(const char *file, const char *key, char *val, size_t n) {
    char line[1024];
    FILE *f = fopen(file, "r");
    int found = 0;
    if (!f) return 0;
    while (fgets(line, sizeof line, f)) {
        char *eq = strchr(line, '=');
        if (line[0] == '#' || !eq) continue;
        *eq = 0;
        uf_trim(line);
        if (strcasecmp(line, key) == 0) {
            char *v = eq + 1;
            uf_trim(v);
            snprintf(val, n, "%s", v);
            found = 1;
        }
    }
    fclose(f);
    return found;
}

static long uf_get_long(const char *file, const char *key, long def) {
    char v[64];
    return uf_get(file, key, v, sizeof v) ? strtol(v, NULL, 0) : def;
}

/* Writes "key=value" into a state file: replaces the key's line or appends one; the other lines stay.
 * The file is rewritten through a temporary file and a rename, so a reader never sees half of it.
 * header: first line written when the file is created. 1 on success. */
static int uf_set(const char *file, const char *key, const char *val, const char *header) {
    char tmp[PATH_MAX + 8], line[1024];
    FILE *in = fopen(file, "r"), *out;
    int done = 0;
    snprintf(tmp, sizeof tmp, "%s.%d.tmp", file, (int)getpid());
    out = fopen(tmp, "w");
    if (!out) { if (in) fclose(in); return 0; }
    if (!in && header) fprintf(out, "%s\n", header);
    while (in && fgets(line, sizeof line, in)) {
        char k[1024], *eq;
        snprintf(k, sizeof k, "%s", line);
        eq = strchr(k, '=');
        if (k[0] != '#' && eq) {
            *eq = 0;
            uf_trim(k);
            if (strcasecmp(k, key) == 0) {
                if (!done) fprintf(out, "%s=%s\n", key, val);
                done = 1;
                continue;
            }
        }
        fputs(line, out);
        if (line[0] && line[strlen(line) - 1] != '\n') fputc('\n', out);
    }
    if (!done) fprintf(out, "%s=%s\n", key, val);
    if (in) fclose(in);
    if (fclose(out) != 0) { unlink(tmp); return 0; }
    if (rename(tmp, file) != 0) { unlink(tmp); return 0; }
    return 1;
}

static int uf_set_long(const char *file, const char *key, long v, const char *header) {
    char s[32];
    snprintf(s, sizeof s, "%ld", v);
    return uf_set(file, key, s, header);
}

/* Copies text into a buffer that a VB "ByVal s As String" Declare passed: the buffer holds the caller's
 * string, so at most its length is written and the rest is NUL-filled. When the caller passed a string of
 * NULs (length 0 to C), min_cap is the size every caller of that function is known to pass. */
static void uf_fill(char *buf, const char *text, size_t min_cap) {
    size_t cap, k;
    if (!buf) return;
    cap = strlen(buf);
    if (cap == 0 && min_cap) cap = min_cap - 1;
    k = strlen(text);
    if (k > cap) k = cap;
    memcpy(buf, text, k);
    memset(buf + k, 0, cap - k);
}

#endif
