/* Stand-in for Windows CE's coredll (part): LoadLibrary, LoadString and FreeLibrary of the unit's resource
 * libraries, the language files <code>.dll of the application (modLingue). On this machine such a library
 * is a plain text string table: one line per string, <id>=<text> (UTF-8; '#' starts a comment line).
 * LoadLibrary gives 0 (NULL, as CE on failure) when the file is missing. */
#include "../common/unitfile.h"
#include <stdint.h>

typedef struct { unsigned id; char *text; } entry;
typedef struct { int n; entry *e; } table;

intptr_t LoadLibrary(const char *name) {
    char path[PATH_MAX], line[4096];
    uf_map(name, NULL, path, sizeof path);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    table *t = calloc(1, sizeof *t);
    while (fgets(line, sizeof line, f)) {
        char *eq = strchr(line, '=');
        if (line[0] == '#' || !eq) continue;
        line[strcspn(line, "\r\n")] = 0;
        t->e = realloc(t->e, (t->n + 1) * sizeof *t->e);
        t->e[t->n].id = (unsigned)strtoul(line, NULL, 10);
        t->e[t->n].text = strdup(eq + 1);
        t->n++;
    }
    fclose(f);
    return (intptr_t)t;
}

int FreeLibrary(intptr_t h) {
    table *t = (table *)h;
    if (!t || h == 1) return 0;
    for (int i = 0; i < t->n; i++) free(t->e[i].text);
    free(t->e);
    free(t);
    return 1;
}

/* Copies the string into buf (room for n characters with the terminator); its length, 0 when missing. */
int LoadString(intptr_t h, unsigned id, char *buf, int n) {
    table *t = (table *)h;
    if (!t || h == 1 || n <= 0) return 0;
    for (int i = 0; i < t->n; i++)
        if (t->e[i].id == id) {
            snprintf(buf, n, "%s", t->e[i].text);
            return (int)strlen(buf);
        }
    return 0;
}
