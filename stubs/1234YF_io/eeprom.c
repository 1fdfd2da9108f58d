/* Plain stand-in for the unit's EEPROM and power board library "\Windows\1234YF_io.dll" (a device; not the
 * real thing). It keeps what the programs store in the EEPROM in a plain text file of the unit,
 * <unit root>/eeprom.txt, one "key=value" a line (see stubs/NATIVE.md for the keys), and answers from it.
 * It checks no code: eepromIsRacValid always refuses, and only eepromSetProductRegistration (called by the
 * program's own code) changes the registration. Firmware, OS and logo updates can't be flashed here: they
 * are recorded in the file and reported done. */
#include "../common/unitfile.h"
#include <stdint.h>

#define EEPROM_FILE "eeprom.txt"
#define HEADER "# EEPROM and power board of the unit (stand-in of \\Windows\\1234YF_io.dll)"
#define SN_LEN 13
#define PERSONAL_CODE_LEN 14

typedef struct { int16_t year, month, dow, day, hour, minute, second, ms; } SYSTEMTIME;

static int32_t last_error;

static void file(char *p, size_t n) { uf_path(EEPROM_FILE, p, n); }

static int32_t get_text(const char *key, char *v, size_t n) {
    char f[PATH_MAX];
    file(f, sizeof f);
    if (!uf_get(f, key, v, n)) v[0] = 0;
    return 1;
}

static int32_t set_text(const char *key, const char *v) {
    char f[PATH_MAX];
    file(f, sizeof f);
    if (uf_set(f, key, v, HEADER)) { last_error = 0; return 1; }
    last_error = 1;
    return 0;
}

static long get_num(const char *key, long def) {
    char f[PATH_MAX];
    file(f, sizeof f);
    return uf_get_long(f, key, def);
}

static int32_t set_num(const char *key, long v) {
    char s[32];
    snprintf(s, sizeof s, "%ld", v);
    return set_text(key, s);
}

/* A SYSTEMTIME is kept as its eight fields: year month day-of-week day hour minute second milliseconds.
 * A value never written reads as all zeros, as a blank EEPROM does. */
static int32_t get_time(const char *key, SYSTEMTIME *t) {
    char v[128];
    int a[8] = {0};
    if (!t) return 0;
    get_text(key, v, sizeof v);
    sscanf(v, "%d %d %d %d %d %d %d %d", &a[0], &a[1], &a[2], &a[3], &a[4], &a[5], &a[6], &a[7]);
    t->year = a[0]; t->month = a[1]; t->dow = a[2]; t->day = a[3];
    t->hour = a[4]; t->minute = a[5]; t->second = a[6]; t->ms = a[7];
    last_error = 0;
    return 1;
}

static int32_t set_time(const char *key, const SYSTEMTIME *t) {
    char v[128];
    if (!t) return 0;
    snprintf(v, sizeof v, "%d %d %d %d %d %d %d %d", t->year, t->month, t->dow, t->day, t->hour, t->minute,
             t->second, t->ms);
    return set_text(key, v);
}

/* ---- power board ---- */

/* Four ASCII digits of the board's firmware version ("1000" is 1.0.0.0) into a 5-byte buffer. */
int32_t getPowerBoardVersion(uint8_t *version_string) {
    char v[32];
    long n;
    if (!version_string) return 0;
    get_text("power_board_version", v, sizeof v);
    n = v[0] ? strtol(v, NULL, 10) : 1000;
    snprintf((char *)version_string, 5, "%04ld", n % 10000);
    return 1;
}

/* Programs the power board: nothing to flash here, so the update is reported complete (val = tot). */
int32_t updatePowerBoard(int32_t *tot, int32_t *val) {
    if (tot) *tot = 100;
    if (val) *val = 100;
    set_num("power_board_updates", get_num("power_board_updates", 0) + 1);
    return 1;
}

int32_t getPwrBrdLastErrorNo(void) { return last_error; }

int32_t _1234yfOpenIoLib(int32_t mode, int32_t modules_pattern) { last_error = 0; return 1; }

int32_t _1234yfCloseIoLib(void) { return 1; }

/* ---- EEPROM ---- */

/* 13 bytes of serial number (NUL-padded) into the caller's 14-byte buffer. */
int32_t eepromGetSerialNumber(uint8_t *serial_number) {
    char v[64];
    if (!serial_number) return 0;
    get_text("serial_number", v, sizeof v);
    memset(serial_number, 0, SN_LEN);
    memcpy(serial_number, v, strlen(v) > SN_LEN ? SN_LEN : strlen(v));
    last_error = 0;
    return 1;
}

/* The caller passes only the array (no length): at most 13 bytes are taken, up to the first byte that is
 * not printable text. */
int32_t eepromSetSerialNumber(const uint8_t *serial_number) {
    char v[SN_LEN + 1];
    int i;
    if (!serial_number) return 0;
    for (i = 0; i < SN_LEN && serial_number[i] >= 0x20 && serial_number[i] < 0x7f; i++) v[i] = serial_number[i];
    v[i] = 0;
    return set_text("serial_number", v);
}

int32_t eepromGetFactoryTime(SYSTEMTIME *time) { return get_time("factory_time", time); }
int32_t eepromSetFactoryTime(const SYSTEMTIME *time) { return set_time("factory_time", time); }
int32_t eepromGetTimeSpan(SYSTEMTIME *time) { return get_time("time_span", time); }
int32_t eepromSetTimeSpan(const SYSTEMTIME *time) { return set_time("time_span", time); }

int32_t eepromIsProductRegistered(int32_t *status) {
    if (!status) return 0;
    *status = get_num("product_registered", 0) ? 1 : 0;
    last_error = 0;
    return 1;
}

/* Stores what the program's own code asks; nothing else in the stand-ins changes it. */
int32_t eepromSetProductRegistration(int32_t status) { return set_num("product_registered", status ? 1 : 0); }

int32_t eepromIsSerialNumberObsolete(int32_t *status) {
    if (!status) return 0;
    *status = get_num("serial_number_obsolete", 0) ? 1 : 0;
    last_error = 0;
    return 1;
}

/* The unit's personal code (the key the user reads out to get an activation code): 14 characters
 * "XXXX-XXXX-XXXX" derived from the serial number, always the same for the same serial. */
int32_t eepromGetPersonalCode(uint8_t *personal_code) {
    char sn[64], code[PERSONAL_CODE_LEN + 1];
    uint64_t h = 1469598103934665603ull;
    const char *c;
    if (!personal_code) return 0;
    get_text("serial_number", sn, sizeof sn);
    if (!sn[0]) { last_error = 2; return 0; }
    for (c = sn; *c; c++) h = (h ^ (unsigned char)*c) * 1099511628211ull;
    snprintf(code, sizeof code, "%04X-%04X-%04X", (unsigned)(h >> 48) & 0xffff, (unsigned)(h >> 32) & 0xffff,
             (unsigned)(h >> 16) & 0xffff);
    memcpy(personal_code, code, PERSONAL_CODE_LEN);
    last_error = 0;
    return 1;
}

/* Activation code check: the stand-in accepts no code, ever. The check runs (TRUE) and refuses (status 0). */
int32_t eepromIsRacValid(const char *RAC, int32_t *status) {
    if (status) *status = 0;
    last_error = 0;
    return 1;
}

int32_t eepromGetLastErrorNumber(void) { return last_error; }

int32_t eepromGetVersion(uint16_t *version) {
    if (!version) return 0;
    *version = (uint16_t)get_num("eeprom_version", 513);
    return 1;
}

int32_t eepromSetDBRegistration(int32_t status) { return set_num("db_registered", status ? 1 : 0); }

int32_t eepromIsDBRegistered(int32_t *status) {
    if (!status) return 0;
    *status = get_num("db_registered", 0) ? 1 : 0;
    return 1;
}

int32_t eepromGetDbVersion(uint16_t *version) {
    if (!version) return 0;
    *version = (uint16_t)get_num("db_version", 0);
    return 1;
}

int32_t eepromSetDbVersion(uint16_t version) { return set_num("db_version", version); }

int32_t eepromGetDbSwId(uint8_t *id) {
    if (!id) return 0;
    *id = (uint8_t)get_num("db_swid", 0);
    return 1;
}

int32_t eepromSetDbSwId(uint8_t id) { return set_num("db_swid", id); }

/* ---- operating system and boot logo: recorded, reported done ---- */

int32_t _1234yfUpdateBootLoaderLogo(const char *FileName) {
    char p[PATH_MAX];
    uf_map(FileName, NULL, p, sizeof p);
    if (access(p, R_OK) != 0) { last_error = 3; return 0; }
    return set_text("boot_logo_update", FileName ? FileName : "");
}

int32_t _1234yfUpdateOS(const char *FileName, int32_t bSafe) {
    char p[PATH_MAX], v[PATH_MAX + 16];
    uf_map(FileName, NULL, p, sizeof p);
    if (access(p, R_OK) != 0) { last_error = 3; return 0; }
    snprintf(v, sizeof v, "%s;safe=%d", FileName ? FileName : "", bSafe ? 1 : 0);
    return set_text("os_update", v);
}
