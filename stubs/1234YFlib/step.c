/* I/O board library stand-in (1234YFlib.dll; not the real thing): what the procedures' own steps
 * (proc_<name>.c, run by the board's thread with yf_lock held) read and write: the setup values the library
 * keeps (R1234YF_values.ini, data.c) and the app's gauDat elements (eac_SetMemoryDatVal). */
#include "script.h"

/* The IOSETUPVAL number of a setup value's name (the key of R1234YF_values.ini), -1 if none. */
int yf_setup_id(const char *name) {
    for (int i = 0; i < IOSETUPVAL_COUNT; i++)
        if (strcmp(IOSETUPVAL_NAMES[i], name) == 0) return i;
    return -1;
}

float yf_step_setup(int quale) {
    if (quale < 0 || quale >= N_QUALE) return 0;
    return yf_table[TYPEDATA_VALUE][quale].f0;
}

/* A setup value the board changes itself (a counter reset or increase): kept, and written to the unit's
 * R1234YF_values.ini as the app writes its own (two decimals), so it holds after a restart. */
void yf_step_setup_set(int quale, float v) {
    char path[PATH_MAX], text[64];
    if (quale < 0 || quale >= IOSETUPVAL_COUNT) return;
    yf_table[TYPEDATA_VALUE][quale].f0 = v;
    yf_table[TYPEDATA_VALUE][quale].set = 1;
    snprintf(text, sizeof text, "%.2f", v);
    uf_map("R1234YF_values.ini", APP_DIR, path, sizeof path);
    yf_ini_set(path, NULL, IOSETUPVAL_NAMES[quale], text);
}

void yf_step_dat(int i, float v) {
    if (i < 0 || i >= N_DAT || !yf_dat[i]) return;
    yf_dat[i]->a = (int32_t)v;
    yf_dat[i]->s = v;
}

float yf_step_dat_get(int i) {
    if (i < 0 || i >= N_DAT || !yf_dat[i]) return 0;
    return yf_dat[i]->s;
}

/* A channel's reading from sensors.txt (def when the file has no line for it). */
float yf_step_reading(int ch, float def) {
    yf_reading r[N_ADC];
    if (ch < 0 || ch >= N_ADC) return def;
    yf_sensors_read(r);
    return r[ch].valid ? r[ch].value : def;
}

/* Another key of sensors.txt as a number (def when absent). */
float yf_step_key(const char *key, float def) {
    float v = def;
    yf_sensor_extra(key, &v);
    return v;
}
