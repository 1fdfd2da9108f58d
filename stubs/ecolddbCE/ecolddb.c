/* Plain stand-in for the vehicle database engine "ecolddbCE.dll" (not the real thing): only the TecDoc
 * lookup that uDbase calls. LoadEcoldDb opens the database the program names and reads the TecDoc key file
 * of the unit, <unit root>/tecdoc.txt: plain text, one vehicle row a line,
 *     <TecDoc key>;<field>@<field>@...@<charge>
 * (nine title fields then the refrigerant charge, as uDbase splits them; '#' lines are comments; several
 * lines may share a key). FindTecDoc returns the index (0-based, in file order) of the first row with the
 * key, or -1, and writes the key's rows, separated by '#', into the caller's description buffer. */
#include "../common/unitfile.h"
#include <stdint.h>

enum { ECOLDDB_OK, ECOLDDB_ERROPENFILE, ECOLDDB_ERRREADFILE, ECOLDDB_ERRMEM, ECOLDDB_ERRLANG };

#define TECDOC_FILE "tecdoc.txt"

typedef struct { char *key, *row; } tecrow;

static tecrow *rows;
static int nrows;

void CloseEcoldDb(void) {
    for (int i = 0; i < nrows; i++) { free(rows[i].key); free(rows[i].row); }
    free(rows);
    rows = NULL;
    nrows = 0;
}

int32_t LoadEcoldDb(const char *wFilename, int32_t language) {
    char p[PATH_MAX], line[4096];
    FILE *f;
    int cap = 0;
    if (language < 0) return ECOLDDB_ERRLANG;
    uf_map(wFilename, "NANDFlash/ac", p, sizeof p);
    if (access(p, R_OK) != 0) return ECOLDDB_ERROPENFILE;
    CloseEcoldDb();
    uf_path(TECDOC_FILE, p, sizeof p);
    f = fopen(p, "r");
    if (!f) return ECOLDDB_ERRREADFILE;
    while (fgets(line, sizeof line, f)) {
        char *semi;
        uf_trim(line);
        if (!line[0] || line[0] == '#' || !(semi = strchr(line, ';'))) continue;
        *semi = 0;
        if (nrows == cap) {
            tecrow *n = realloc(rows, (cap = cap ? cap * 2 : 64) * sizeof *rows);
            if (!n) { fclose(f); CloseEcoldDb(); return ECOLDDB_ERRMEM; }
            rows = n;
        }
        uf_trim(line);
        rows[nrows].key = strdup(line);
        rows[nrows].row = strdup(semi + 1);
        nrows++;
    }
    fclose(f);
    return ECOLDDB_OK;
}

int32_t FindTecDoc(const char *wTecdoc, char *wDescritions) {
    char key[256], out[8192] = "";
    int first = -1;
    size_t len = 0;
    if (!wTecdoc) return -1;
    snprintf(key, sizeof key, "%s", wTecdoc);
    uf_trim(key);
    for (int i = 0; i < nrows; i++) {
        if (strcasecmp(rows[i].key, key) != 0) continue;
        if (first < 0) first = i;
        len += snprintf(out + len, len < sizeof out ? sizeof out - len : 0, "%s#", rows[i].row);
    }
    if (first >= 0) uf_fill(wDescritions, out, 0);
    return first;
}
