/* I/O board library stand-in (1234YFlib.dll; not the real thing): the board's own state, kept in a plain
 * text file of the unit, <unit root>/board.txt ("key=value"): backlight level, clock offset of the board's
 * real-time clock, the digital-pot EEPROM cells, firmware version byte and device name. */
#include "yf.h"

void yf_board_file(char *p, size_t n) { uf_path(BOARD_FILE, p, n); }

long yf_board_get(const char *key, long def) {
    char p[PATH_MAX];
    yf_board_file(p, sizeof p);
    return uf_get_long(p, key, def);
}

int yf_board_set(const char *key, long v) {
    char p[PATH_MAX];
    yf_board_file(p, sizeof p);
    return uf_set_long(p, key, v, BOARD_HEADER);
}

int yf_board_text(const char *key, char *out, size_t n) {
    char p[PATH_MAX];
    yf_board_file(p, sizeof p);
    return uf_get(p, key, out, n);
}
