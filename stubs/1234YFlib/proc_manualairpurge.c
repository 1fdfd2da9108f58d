/* I/O board library stand-in (1234YFlib.dll; not the real thing): the manual air purge, IOPROC.SERVICE with
 * IOPRM.SERVICE_AIRPURGE (wManualAirPurge: Air purge info in the Settings, Service and Production menus).
 * While the page is open the board works out, every second, the pressure of the air in its tank into
 * gauDat(0): the tank's pressure (sensors.txt tank_pressure, bar, gauge) less the refrigerant's saturation
 * pressure at the tank's temperature (tank_temperature; R1234yf, or R134a when setup value bRefrigerantType
 * is 0), never below 0. The page opens and closes the purge valve (output EV15, IOUTILITY.SET); while it is
 * open the air goes out: what is left of it shrinks by sensors.txt air_vent_per_second (0.2) each second.
 * The page ends it (Esc, then IDLE) or the operator's abort (PROCEDURECOMPLETE PCID.ABORT). */
#include "script.h"

#define EV15 14

/* Saturation pressure (bar, absolute) every 10 degrees C from -40 to 70. */
static const float sat_1234yf[] = {0.62f, 0.99f, 1.51f, 2.22f, 3.16f, 4.39f, 5.92f, 7.83f, 10.16f, 13.02f, 16.44f, 20.45f};
static const float sat_134a[] = {0.51f, 0.84f, 1.33f, 2.01f, 2.93f, 4.15f, 5.72f, 7.70f, 10.17f, 13.18f, 16.82f, 21.17f};

static float saturation(const float *t, float c) {
    float x = (c + 40.0f) / 10.0f;
    int i = (int)x;
    if (i < 0) return t[0];
    if (i >= 11) return t[11];
    return t[i] + (t[i + 1] - t[i]) * (x - i);
}

static int purge(yf_step *c) {
    static float left;
    static long long next;
    if (c->first) { left = 1.0f; next = c->now; }
    if (c->now < next) return STAY;
    next += 1000;
    if (yf_outputs() & (1u << EV15)) left *= 1.0f - yf_step_key("air_vent_per_second", 0.2f);
    float temp = yf_step_reading(ADCVAL_T3_BOMBOLA, 20.0f);
    float sat = saturation(yf_step_setup(yf_setup_id("bRefrigerantType")) != 0 ? sat_1234yf : sat_134a, temp);
    float air = (yf_step_reading(ADCVAL_P3_BOMBOLA, 0) + 1.013f - sat) * left;
    yf_step_dat(0, air > 0 ? air : 0);
    return STAY;
}

const step yf_s_manualairpurge[] = {START, CALL(purge)};
