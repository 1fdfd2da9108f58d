/* I/O board library stand-in (1234YFlib.dll; not the real thing): eac_IniGetValueString and
 * eac_IniWriteValueString read and write real INI files ("[section]" lines, "key=value" lines; keys and
 * sections without regard to case). An empty or missing section means the whole file, as the programs use
 * it for R1234YF_values.ini. File names: a bare name is in the application's folder (\NANDFlash\ac\, where
 * the app reads the same files through App.strPath); "\x\y" is a unit path and "x\y" is relative to the
 * unit's root (stubs/common/unitfile.h). */
#include "yf.h"

#define MAXLINES 4096

typedef struct { char **v; int n; const char *eol; } lines;

static void free_lines(lines *l) {
    for (int i = 0; i < l->n; i++) free(l->v[i]);
    free(l->v);
}

static int read_lines(const char *path, lines *l) {
    char buf[2048];
    FILE *f = fopen(path, "r");
    l->v = NULL;
    l->n = 0;
    l->eol = "\r\n";
    if (!f) return 0;
    l->v = calloc(MAXLINES, sizeof *l->v);
    while (l->v && l->n < MAXLINES && fgets(buf, sizeof buf, f)) {
        size_t k = strlen(buf);
        if (l->n == 0) l->eol = (k >= 2 && buf[k - 2] == '\r') ? "\r\n" : "\n";
        while (k && (buf[k - 1] == '\n' || buf[k - 1] == '\r')) buf[--k] = 0;
        l->v[l->n++] = strdup(buf);
    }
    fclose(f);
    return 1;
}

/* "[name]" line: 1 and the name in out. */
static int section_of(const char *line, char *out, size_t n) {
    char t[512], *e;
    snprintf(t, sizeof t, "%s", line);
    uf_trim(t);
    if (t[0] != '[' || !(e = strchr(t, ']'))) return 0;
    *e = 0;
    snprintf(out, n, "%s", t + 1);
    uf_trim(out);
    return 1;
}

/* "key=value" line with this key: 1 and the value in val (if given). */
static int key_of(const char *line, const char *key, char *val, size_t n) {
    char t[2048], *eq;
    snprintf(t, sizeof t, "%s", line);
    uf_trim(t);
    if (t[0] == ';' || t[0] == '#' || !(eq = strchr(t, '='))) return 0;
    *eq = 0;
    uf_trim(t);
    if (strcasecmp(t, key) != 0) return 0;
    if (val) {
        snprintf(val, n, "%s", eq + 1);
        uf_trim(val);
    }
    return 1;
}

/* Index of the key's line in the section (any section when none is given), or -1; *end gets the index
 * where a new key of the section goes (-1: the section is missing). */
static int find(const lines *l, const char *section, const char *key, char *val, size_t n, int *end) {
    int any = !section || !*section, in = any, found = -1;
    char s[512];
    if (end) *end = any ? l->n : -1;
    for (int i = 0; i < l->n; i++) {
        if (section_of(l->v[i], s, sizeof s)) {
            if (!any) {
                in = strcasecmp(s, section) == 0;
                if (in && end) *end = i + 1;
            }
            continue;
        }
        if (in && found < 0 && key_of(l->v[i], key, val, n)) found = i;
        if (in && end && !any && l->v[i][0]) *end = i + 1;
    }
    return found;
}

int yf_ini_get(const char *path, const char *section, const char *key, char *out, size_t n) {
    lines l;
    int i;
    if (!key || !read_lines(path, &l)) return 0;
    i = find(&l, section, key, out, n, NULL);
    free_lines(&l);
    return i >= 0;
}

int yf_ini_set(const char *path, const char *section, const char *key, const char *value) {
    lines l;
    char tmp[PATH_MAX + 16], line[2048];
    int i, end, ok = 1;
    FILE *f;
    if (!key) return 0;
    if (!read_lines(path, &l)) l.v = calloc(MAXLINES, sizeof *l.v);
    if (!l.v) return 0;
    snprintf(line, sizeof line, "%s=%s", key, value ? value : "");
    i = find(&l, section, key, NULL, 0, &end);
    if (i >= 0) {
        free(l.v[i]);
        l.v[i] = strdup(line);
    } else if (l.n + 2 < MAXLINES) {
        if (end < 0) {
            char s[512];
            snprintf(s, sizeof s, "[%s]", section);
            l.v[l.n++] = strdup(s);
            end = l.n;
        }
        memmove(l.v + end + 1, l.v + end, (l.n - end) * sizeof *l.v);
        l.v[end] = strdup(line);
        l.n++;
    } else ok = 0;
    snprintf(tmp, sizeof tmp, "%s.%d.tmp", path, (int)getpid());
    if (ok && (f = fopen(tmp, "w"))) {
        for (int k = 0; k < l.n; k++) fprintf(f, "%s%s", l.v[k] ? l.v[k] : "", l.eol);
        ok = fclose(f) == 0 && rename(tmp, path) == 0;
        if (!ok) unlink(tmp);
    } else ok = 0;
    free_lines(&l);
    return ok;
}

/* Value of the key into the caller's string (at most its length, NUL-padded); TRUE if the key exists. */
int32_t eac_IniGetValueString(const char *strFile, const char *strSection, const char *strKey, char *strValue) {
    char path[PATH_MAX], v[2048];
    uf_map(strFile, APP_DIR, path, sizeof path);
    if (!yf_ini_get(path, strSection, strKey, v, sizeof v)) return 0;
    uf_fill(strValue, v, 0);
    return 1;
}

int32_t eac_IniWriteValueString(const char *strFile, const char *strSection, const char *strKey,
                                const char *strValue) {
    char path[PATH_MAX];
    uf_map(strFile, APP_DIR, path, sizeof path);
    return yf_ini_set(path, strSection, strKey, strValue);
}
