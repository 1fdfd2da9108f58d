/* I/O board library stand-in (1234YFlib.dll; not the real thing): the vehicle database protection.
 * SoftwareProtection never accepts a code: CHECK_CCODE always fails (0; the program takes 1 as a valid
 * code) and COMPARE_PCODE always answers that a code is needed (0), so no database that needs a code is
 * ever enabled by this stand-in. READ_PCODE gives the unit's personal code for the database (18 digits
 * derived from the unit's serial number, database type and version; the same every time); WRITE_PCODE
 * keeps what the program writes (board.txt db_pcode_<type>_<version>; an empty code clears it), and
 * nothing reads it as an enable. I007crypt (the database's text decoding) decodes nothing: the text is left
 * as it is. */
#include "yf.h"

static void personal_code(uint32_t id, uint32_t ver, char *out, size_t n) {
    char p[PATH_MAX], sn[64] = "";
    uint64_t h = 1469598103934665603ull;
    uf_path("eeprom.txt", p, sizeof p);
    uf_get(p, "serial_number", sn, sizeof sn);
    for (const char *c = sn; *c; c++) h = (h ^ (unsigned char)*c) * 1099511628211ull;
    h = (h ^ id) * 1099511628211ull;
    h = (h ^ ver) * 1099511628211ull;
    snprintf(out, n, "%018llu", (unsigned long long)(h % 1000000000000000000ull));
}

uint8_t SoftwareProtection(char *pCode, uint8_t Mode, uint32_t Id, uint32_t dbVersion) {
    char code[32], key[64], p[PATH_MAX], v[64];
    switch (Mode) {
    case ABILITATION_READ_PCODE:
        personal_code(Id, dbVersion, code, sizeof code);
        uf_fill(pCode, code, 0);
        return 0;
    case ABILITATION_WRITE_PCODE:
        snprintf(key, sizeof key, "db_pcode_%u_%u", Id, dbVersion);
        snprintf(v, sizeof v, "%s", pCode ? pCode : "");
        uf_trim(v);
        yf_board_file(p, sizeof p);
        uf_set(p, key, v, BOARD_HEADER);
        return 0;
    case ABILITATION_CHECK_CCODE:
    case ABILITATION_COMPARE_PCODE:
    default:
        return 0;
    }
}

void I007crypt(char *s, uint32_t Id, uint32_t slen) {}
