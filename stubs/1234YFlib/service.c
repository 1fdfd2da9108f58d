/* I/O board library stand-in (1234YFlib.dll; not the real thing): what the service procedures share (see
 * service.h). The vehicle's A/C system, the tank and the bottles are keys of sensors.txt: a recovery moves
 * the vehicle's refrigerant into the tank and its oil into the drained-oil bottle, a charge moves the
 * amounts the page asked for the other way, so the readings and the results follow from that file. */
#include "service.h"
#include <time.h>

int32_t eac_GetData(int32_t type, int32_t quale, float *f0, float *f1);
int32_t eac_SetData(int32_t type, int32_t quale, float f0, float f1);

yf_job yf_auto, yf_charge_job;

static long long seconds_ms(const char *key, float def) {
    float s = yf_sensor_num(key, def);
    return s > 0 ? (long long)(s * 1000) : 0;
}

long long yf_phase_ms(void) { return seconds_ms("phase_seconds", 1); }
long long yf_transfer_ms(void) { return seconds_ms("transfer_seconds", 3); }
long long yf_minutes_ms(float minutes) { return (long long)(minutes * seconds_ms("minute_seconds", 1)); }

void yf_phase(int fsid) { yf_script_post(1, IOMSG_FASE_START, fsid); }
void yf_warning(int code, int buttons) { yf_script_post(1, IOMSG_WARNING, buttons | code); }
void yf_error(int code, int buttons) { yf_script_post(1, IOMSG_ERROR, buttons | code); }
void yf_complete(int pcid) { yf_script_post(1, IOMSG_PROCEDURECOMPLETE, pcid); }

void yf_show(int slot, float v) {
    yf_script_dat(slot, v);
    yf_script_post(0, IOMSG_DATVALUECHANGED, slot);
}

static int setup_index(const char *name) {
    for (int i = 0; i < IOSETUPVAL_COUNT; i++)
        if (strcmp(IOSETUPVAL_NAMES[i], name) == 0) return i;
    return -1;
}

float yf_setup(const char *name, float def) {
    float v = 0;
    int i = setup_index(name);
    if (i < 0) return def;
    eac_GetData(TYPEDATA_VALUE, i, &v, NULL);
    return v != 0 ? v : def;
}

void yf_setup_add(const char *name, float v) {
    float old = 0;
    int i = setup_index(name);
    if (i < 0) return;
    eac_GetData(TYPEDATA_VALUE, i, &old, NULL);
    eac_SetData(TYPEDATA_VALUE, i, old + v, -1.0f);
}

float yf_user_value(int quale) {
    float v = 0;
    eac_GetData(TYPEDATA_USERDEFINITED, quale, &v, NULL);
    return v;
}

float yf_get(const char *key, float def) { return yf_sensor_num(key, def); }
void yf_put(const char *key, float v) { yf_sensor_set(key, v); }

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

/* Called by the engine when a procedure starts: back in standby, a service is over. */
void yf_service_go(int proc, int param) {
    if (proc == IOPROC_STANDBY) {
        memset(&yf_auto, 0, sizeof yf_auto);
        memset(&yf_charge_job, 0, sizeof yf_charge_job);
    }
}
