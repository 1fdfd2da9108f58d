/* I/O board library stand-in (1234YFlib.dll; not the real thing): what the service procedures share (see
 * service.h). The vehicle's A/C system, the tank and the bottles are keys of sensors.txt: a recovery moves
 * the vehicle's refrigerant into the tank and its oil into the drained-oil bottle, a charge moves the
 * amounts the page asked for the other way, so the readings and the results follow from that file. */
#include "service.h"
#include <time.h>

yf_job yf_auto, yf_charge_job;

static long long seconds_ms(const char *key, float def) {
    float s = yf_step_key(key, def);
    return s > 0 ? (long long)(s * 1000) : 0;
}

long long yf_phase_ms(void) { return seconds_ms("phase_seconds", 1); }
long long yf_transfer_ms(void) { return seconds_ms("transfer_seconds", 3); }
long long yf_minutes_ms(float minutes) { return (long long)(minutes * seconds_ms("minute_seconds", 1)); }

static long long wait_from;

int yf_wait(long long ms) {
    long long t = yf_ms();
    if (!wait_from) wait_from = t;
    if (t - wait_from < ms) return 0;
    wait_from = 0;
    return 1;
}

void yf_phase(int fsid) { yf_step_logic(IOMSG_FASE_START, fsid); }
void yf_warning(int code, int buttons) { yf_step_logic(IOMSG_WARNING, buttons | code); }
void yf_error(int code, int buttons) { yf_step_logic(IOMSG_ERROR, buttons | code); }
void yf_complete(int pcid) { yf_step_logic(IOMSG_PROCEDURECOMPLETE, pcid); }

void yf_show(int slot, float v) {
    yf_step_dat(slot, v);
    yf_step_value(IOMSG_DATVALUECHANGED, slot);
}

float yf_setup(const char *name, float def) {
    float v = yf_step_setup(yf_setup_id(name));
    return v != 0 ? v : def;
}

void yf_setup_add(const char *name, float v) {
    int i = yf_setup_id(name);
    yf_step_setup_set(i, yf_step_setup(i) + v);
}

float yf_user_value(int quale) { return quale >= 0 && quale < N_QUALE ? yf_table[TYPEDATA_USERDEFINITED][quale].f0 : 0; }

/* The channels of sensors.txt by their plain names (the readings, whichever name the file uses). */
static const struct { const char *name; int ch; } channels[] = {
    {"tank_weight", ADCVAL_B1_REFRIGERANTE}, {"oil_in", ADCVAL_B2_OLIOIN}, {"dye", ADCVAL_B4_TRACCIANTE},
    {"oil_out", ADCVAL_B3_OLIOOUT}, {"tank_pressure", ADCVAL_P3_BOMBOLA}, {"high_pressure", ADCVAL_P4_HP},
    {"low_pressure", ADCVAL_P1_LP}, {"vacuum", ADCVAL_P5_VACUUM}, {"oil_in2", ADCVAL_B5_OLIOIN2},
};

float yf_get(const char *key, float def) {
    for (size_t i = 0; i < sizeof channels / sizeof channels[0]; i++)
        if (strcmp(channels[i].name, key) == 0) return yf_step_reading(channels[i].ch, def);
    return yf_step_key(key, def);
}

void yf_put(const char *key, float v) { yf_sensor_set(key, v); }

/* What the unit's bottles, tank and the vehicle hold when sensors.txt does not say (its template's). */
static float level(const char *key) {
    static const struct { const char *key; float def; } defs[] = {
        {"tank_weight", 10}, {"oil_in", 250}, {"oil_in2", 250}, {"dye", 150}, {"oil_out", 50},
        {"vehicle_refrigerant", 0.6f}, {"vehicle_oil", 12},
    };
    for (size_t i = 0; i < sizeof defs / sizeof defs[0]; i++)
        if (strcmp(defs[i].key, key) == 0) return yf_get(key, defs[i].def);
    return yf_get(key, 0);
}

static struct { char from[32], to[32]; float moved; int active; } mv;

void yf_moving(const char *from, const char *to, float moved) {
    snprintf(mv.from, sizeof mv.from, "%s", from);
    snprintf(mv.to, sizeof mv.to, "%s", to);
    mv.moved = moved;
    mv.active = 1;
}

void yf_moved(void) {
    if (!mv.active) return;
    mv.active = 0;
    if (mv.from[0]) {
        float v = level(mv.from) - mv.moved;
        yf_put(mv.from, v > 0 ? v : 0);
    }
    if (mv.to[0]) yf_put(mv.to, level(mv.to) + mv.moved);
}

void yf_system_pressure(float bar) {
    yf_put("low_pressure", bar);
    yf_put("high_pressure", bar);
}

float yf_vacuum_bar(void) {
    float mbar = yf_get("vacuum", 0);
    if (mbar < 1) mbar = 1;
    return mbar / 1000.0f - 1.01325f;
}

int yf_leak_ok(void) { return yf_get("leak_mbar", 0) <= LEAK_LIMIT_MBAR; }

long long yf_ms(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (long long)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

void yf_timer_start(yf_timer *t) {
    t->t0 = yf_ms();
    t->last = 0;
}

float yf_timer_progress(yf_timer *t, long long total, int *show) {
    long long now = yf_ms();
    float f = total > 0 ? (float)(now - t->t0) / (float)total : 1.0f;
    if (f >= 1) f = 1;
    *show = f >= 1 || now - t->last >= 500;
    if (*show) t->last = now;
    return f;
}

int yf_timed_minutes(yf_step *c, yf_timer *t, float minutes) {
    int show;
    float f;
    if (c->first) yf_timer_start(t);
    f = yf_timer_progress(t, yf_minutes_ms(minutes), &show);
    if (show) yf_show(0, f * minutes * 60.0f);
    return f >= 1.0f;
}

/* Called by the engine when a procedure starts: back in standby, a service is over. */
void yf_service_go(int proc, int param) {
    wait_from = 0;
    yf_moved();
    if (proc == IOPROC_STANDBY) {
        memset(&yf_auto, 0, sizeof yf_auto);
        memset(&yf_charge_job, 0, sizeof yf_charge_job);
    }
}
