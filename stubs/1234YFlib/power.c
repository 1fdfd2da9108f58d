/* Power board programming of the I/O board library stand-in (1234YFlib.dll; not the real thing): the
 * library carries a firmware for the power board, board.txt "power_board_firmware" (four digits, as a
 * package's library brings one; none: nothing to program). IOUTILITY.CHANGE_POWER_BOARD starts the
 * programming when the board's version (eeprom.txt "power_board_version", as \Windows\1234YF_io.dll reads
 * it) differs; each IOUTILITY.PROGRAM_POWER_BOARD_LOOP then writes a quarter of it, and the last one gives
 * the board the new version. */
#include "yf.h"

#define EEPROM_FILE "eeprom.txt"
#define EEPROM_HEADER "# EEPROM and power board of the unit (stand-in of \\Windows\\1234YF_io.dll)"
#define FW_SIZE 100

static int programming, written;

static long board_version(void) {
    char p[PATH_MAX];
    uf_path(EEPROM_FILE, p, sizeof p);
    return uf_get_long(p, "power_board_version", 1000) % 10000;
}

/* p1 total, p2 done, p3 step: 1 programming, 0 nothing to program. */
int yf_power_change(uint16_t *p1, uint16_t *p2, uint16_t *p3) {
    long fw = yf_board_get("power_board_firmware", 0);
    programming = fw > 0 && fw != board_version();
    written = 0;
    if (p1) *p1 = programming ? FW_SIZE : 0;
    if (p2) *p2 = 0;
    if (p3) *p3 = programming ? 1 : 0;
    return 0;
}

/* p0 step as a digit character ('1' programming, '0' done), p1/p2 total/done, p3 the version written or
 * the board's. */
int yf_power_loop(uint8_t *p0, uint16_t *p1, uint16_t *p2, uint16_t *p3) {
    long fw = yf_board_get("power_board_firmware", 0);
    if (!programming) {
        if (p0) *p0 = '0';
        if (p1) *p1 = 0;
        if (p2) *p2 = 0;
        if (p3) *p3 = (uint16_t)board_version();
        return 0;
    }
    written += FW_SIZE / 4;
    if (written >= FW_SIZE) {
        char p[PATH_MAX];
        uf_path(EEPROM_FILE, p, sizeof p);
        uf_set_long(p, "power_board_version", fw, EEPROM_HEADER);
        programming = 0;
    }
    if (p0) *p0 = '1';
    if (p1) *p1 = FW_SIZE;
    if (p2) *p2 = (uint16_t)written;
    if (p3) *p3 = (uint16_t)fw;
    return 0;
}
