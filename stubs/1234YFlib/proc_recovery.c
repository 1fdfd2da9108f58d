/* I/O board library stand-in (1234YFlib.dll; not the real thing): the recovery procedure,
 * IOPROC.RECUPERO (Wrecupero, page R00; also the charge page's recovery). Pressure check: an empty
 * vehicle (no vehicle_refrigerant and no pressure) gives _WARNING RECUPERO_LOW_PRESSURE (OK: recover
 * anyway, Esc: abort, 3: vacuum instead, phase RECUPERO_CALL_VACUUM); the recovery moves sensors.txt
 * vehicle_refrigerant into the tank (tank_weight) over transfer_seconds, the kilograms recovered so far in
 * gauDat(0) (DATVALUECHANGED 0); the recovery vacuum (gauDat(1) seconds, gauDat(2) pressure); with setup
 * bRecoveryPressureRiseTestEnable the pressure-rise test; the final clearing; PROCEDURECOMPLETE. The
 * filter's load (setup fFilterWeight) and the recovered total (fRefrigerant_Recovered) grow by it. */
#include "service.h"

enum { R_CHECK, R_CHECK_WAIT, R_EMPTY_WAIT, R_RUN_START, R_RUN, R_VAC, R_RISE, R_FINAL, R_FINAL_WAIT };
static int st;
static float kg, p0;
static yf_timer tm;

/* Kilograms the last recovery took from the vehicle (the charge proposes them). */
float yf_last_recovered;

static int recovery(yf_step *c) {
    int a, show;
    float f;
    if (c->first) st = R_CHECK;
    switch (st) {
    case R_CHECK:
        yf_phase(FSID_RECUPERO_CHKPRESSURE);
        st = R_CHECK_WAIT;
        return 0;
    case R_CHECK_WAIT:
        if (!yf_wait(yf_phase_ms())) return 0;
        kg = yf_get("vehicle_refrigerant", 0.6f);
        p0 = yf_get("low_pressure", 0);
        if (kg < 0) kg = 0;
        if (kg <= 0.0005f && p0 <= 0.1f) {
            yf_warning(EWID_RECUPERO_LOW_PRESSURE, BTN_OK | BTN_ESC);
            st = R_EMPTY_WAIT;
        } else
            st = R_RUN_START;
        return 0;
    case R_EMPTY_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a == 3) { yf_phase(FSID_RECUPERO_CALL_VACUUM); return 1; }
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        st = R_RUN_START;
        return 0;
    case R_RUN_START:
        yf_step_dat(0, 0);
        yf_phase(FSID_RECUPERO);
        yf_timer_start(&tm);
        st = R_RUN;
        return 0;
    case R_RUN:
        f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
        if (show) yf_show(0, kg * f);
        yf_moving("vehicle_refrigerant", "tank_weight", kg * f);
        if (f < 1) return 0;
        yf_moved();
        yf_system_pressure(0);
        yf_setup_add("fFilterWeight", kg);
        yf_setup_add("fRefrigerant_Recovered", kg);
        yf_last_recovered = kg;
        yf_phase(FSID_RECUPERO_VUOTO);
        yf_timer_start(&tm);
        st = R_VAC;
        return 0;
    case R_VAC:
        f = yf_timer_progress(&tm, yf_phase_ms(), &show);
        if (show) {
            yf_show(2, p0 > 0 ? p0 * (1 - f) : 0);
            yf_show(1, f * yf_phase_ms() / 1000.0f);
        }
        if (f < 1) return 0;
        if (yf_setup("bRecoveryPressureRiseTestEnable", 0) > 0.5f) {
            yf_phase(FSID_RECUPERO_VDA_TEST);
            yf_timer_start(&tm);
            st = R_RISE;
        } else
            st = R_FINAL;
        return 0;
    case R_RISE:
        /* nothing left in the system: its pressure does not rise */
        f = yf_timer_progress(&tm, yf_minutes_ms(1), &show);
        if (show) yf_show(1, f * 60);
        if (f < 1) return 0;
        st = R_FINAL;
        return 0;
    case R_FINAL:
        yf_phase(FSID_RECUPERO_FINAL_CLEARING);
        st = R_FINAL_WAIT;
        return 0;
    case R_FINAL_WAIT:
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_show(0, kg);
        yf_complete(PCID_OK);
        return 1;
    }
    return 1;
}

const step yf_s_recovery[] = {START, CALL(recovery), {OP_IDLE}};
