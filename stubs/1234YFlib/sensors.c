/* I/O board library stand-in (1234YFlib.dll; not the real thing): the board's sensor readings. They come
 * from a plain text file of the unit that a person or a test edits, <unit root>/sensors.txt, one
 * "name=value" a line; it is read again whenever it changes. A channel's name is its modIo ADCVAL name or
 * the plain name below; "<name>.raw=" gives the converter counts (otherwise value x 100). Other keys of
 * the file (e.g. startup_warnings, airpurge_seconds) drive the procedures (engine.c). */
#include "yf.h"
#include <time.h>

static const struct { int ch; const char *vb, *plain, *unit; float def; } channels[] = {
    {ADCVAL_B1_REFRIGERANTE, "B1_REFRIGERANTE", "tank_weight", "kg, refrigerant in the tank", 10.0f},
    {ADCVAL_B2_OLIOIN, "B2_OLIOIN", "oil_in", "g, new oil bottle", 250.0f},
    {ADCVAL_B4_TRACCIANTE, "B4_TRACCIANTE", "dye", "g, dye bottle", 150.0f},
    {ADCVAL_B3_OLIOOUT, "B3_OLIOOUT", "oil_out", "g, drained oil bottle", 50.0f},
    {ADCVAL_P3_BOMBOLA, "P3_BOMBOLA", "tank_pressure", "bar", 6.0f},
    {ADCVAL_P2_SEPARATORE, "P2_SEPARATORE", "separator_pressure", "bar", 0.0f},
    {ADCVAL_P4_HP, "P4_HP", "high_pressure", "bar", 0.0f},
    {ADCVAL_P1_LP, "P1_LP", "low_pressure", "bar", 0.0f},
    {ADCVAL_T1_AMBIENT, "T1_AMBIENT", "ambient_temperature", "degrees C", 22.0f},
    {ADCVAL_H_HUMIDITY, "H_HUMIDITY", "humidity", "%", 45.0f},
    {ADCVAL_T3_BOMBOLA, "T3_BOMBOLA", "tank_temperature", "degrees C", 22.0f},
    {ADCVAL_P5_VACUUM, "P5_VACUUM", "vacuum", "mbar", 0.0f},
    {ADCVAL_B5_OLIOIN2, "B5_OLIOIN2", "oil_in2", "g, second new oil bottle", 250.0f},
};
#define NCH ((int)(sizeof channels / sizeof channels[0]))

static yf_reading cache[N_ADC];
static int raw_given[N_ADC];
static struct timespec cache_mtime;
static int cache_ok;
static pthread_mutex_t sens_lock = PTHREAD_MUTEX_INITIALIZER;

static void sensors_path(char *p, size_t n) { uf_path(SENSORS_FILE, p, n); }

/* Writes the file with every channel at a plain value when the unit has none yet, so its keys are seen. */
static void write_template(const char *p) {
    FILE *f = fopen(p, "w");
    if (!f) return;
    fprintf(f, "# Sensor readings of the I/O board (stand-in of 1234YFlib.dll). Edit freely: the library reads\n"
               "# the file again when it changes. name=value; the modIo ADCVAL name works as well as the plain\n"
               "# name; <name>.raw=<counts> sets the converter counts (otherwise value x 100).\n");
    for (int i = 0; i < NCH; i++)
        fprintf(f, "%s=%.2f\t# %s (%s)\n", channels[i].plain, channels[i].def, channels[i].vb, channels[i].unit);
    fprintf(f, "# Procedures: startup_test_seconds=<n> length of the start-up sensor test; startup_warnings=<wMain\n"
               "# Errori codes, comma separated> that it reports; airpurge_seconds=<n> length of the air purge.\n"
               "# Service procedures: the vehicle's A/C system and how long the phases last.\n"
               "vehicle_refrigerant=0.60\t# kg in the vehicle's system (a recovery takes them, a charge adds)\n"
               "vehicle_oil=12\t# g of oil a recovery's oil drain takes from the vehicle\n"
               "leak_mbar=0\t# pressure rise of the vehicle's system in a leak test (fails above 5)\n"
               "phase_seconds=1\t# short phases\ntransfer_seconds=3\t# moving refrigerant or oil\n"
               "minute_seconds=1\t# seconds one minute of vacuum or leak test lasts here\n");
    fclose(f);
}

static void load(const char *p) {
    char line[512];
    FILE *f = fopen(p, "r");
    for (int i = 0; i < N_ADC; i++) cache[i].valid = raw_given[i] = 0;
    if (!f) return;
    while (fgets(line, sizeof line, f)) {
        char *eq, *hash = strchr(line, '#'), *key, *val;
        int raw = 0;
        if (hash) *hash = 0;
        if (!(eq = strchr(line, '='))) continue;
        *eq = 0;
        key = line;
        val = eq + 1;
        uf_trim(key);
        uf_trim(val);
        size_t kl = strlen(key);
        if (kl > 4 && strcasecmp(key + kl - 4, ".raw") == 0) { key[kl - 4] = 0; raw = 1; }
        for (int i = 0; i < NCH; i++) {
            if (strcasecmp(key, channels[i].vb) != 0 && strcasecmp(key, channels[i].plain) != 0) continue;
            yf_reading *r = &cache[channels[i].ch];
            if (raw) { r->raw = (int32_t)strtol(val, NULL, 10); raw_given[channels[i].ch] = 1; }
            else {
                r->value = strtof(val, NULL);
                if (!raw_given[channels[i].ch]) r->raw = (int32_t)(r->value * 100.0f + (r->value >= 0 ? 0.5f : -0.5f));
                r->valid = 1;
            }
        }
    }
    fclose(f);
}

void yf_sensors_read(yf_reading out[N_ADC]) {
    char p[PATH_MAX];
    struct stat st;
    sensors_path(p, sizeof p);
    pthread_mutex_lock(&sens_lock);
    if (stat(p, &st) != 0) {
        write_template(p);
        cache_ok = 0;
        if (stat(p, &st) != 0) memset(&st, 0, sizeof st);
    }
    if (!cache_ok || st.st_mtim.tv_sec != cache_mtime.tv_sec || st.st_mtim.tv_nsec != cache_mtime.tv_nsec) {
        load(p);
        cache_mtime = st.st_mtim;
        cache_ok = 1;
    }
    memcpy(out, cache, sizeof cache);
    pthread_mutex_unlock(&sens_lock);
}

/* Another key of sensors.txt as text (a '#' comment cut off); 1 if present. */
int yf_sensor_text(const char *key, char *out, size_t n) {
    char p[PATH_MAX];
    sensors_path(p, sizeof p);
    if (!uf_get(p, key, out, n)) return 0;
    char *hash = strchr(out, '#');
    if (hash) { *hash = 0; uf_trim(out); }
    return 1;
}

/* Another key of sensors.txt as a number; 1 if present. */
int yf_sensor_extra(const char *key, float *v) {
    char s[256];
    if (!yf_sensor_text(key, s, sizeof s)) return 0;
    if (v) *v = strtof(s, NULL);
    return 1;
}

/* Writes a key of sensors.txt (a procedure moves refrigerant and oil between the vehicle and the unit's
 * tank and bottles); the readings follow at the next pass. 1 on success. */
int yf_sensor_set(const char *key, float v) {
    char p[PATH_MAX], s[64];
    sensors_path(p, sizeof p);
    snprintf(s, sizeof s, "%.3f", v);
    pthread_mutex_lock(&sens_lock);
    int ok = uf_set(p, key, s, NULL);
    pthread_mutex_unlock(&sens_lock);
    return ok;
}
