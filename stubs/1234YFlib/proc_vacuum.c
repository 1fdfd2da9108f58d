/* I/O board library stand-in (1234YFlib.dll; not the real thing): the vacuum procedure, IOPROC.VACUUM
 * (wVacuum, page V00; param LAUCHTESTPAGEVACUUM: 0 normal, 1 before an air purge, 2 menu, 3 production).
 * Pressure check (the vehicle's low_pressure above 1 bar: _ERROR VACUUM_HIGHPRESSURE and abort), the
 * vacuum time asked (gauDat(0) = setup fTimeVacuum; the page sends the minutes with AD_FLOATVALUE1 and
 * OK) and the leak test question (_WARNING VACUUM_LEAKREQUEST), in an automatic service the time entered
 * on A00 and always a leak test; the vacuum (elapsed seconds in gauDat(0), pressure in gauDat(1) reaching
 * sensors.txt vacuum), the leak test (setup fTimeLeakTest minutes, the pressure rising by leak_mbar:
 * _ERROR VACUUM_LEAK_OK then VACUUM_END_MSG, or VACUUM_LEAKFAIL_END), gauDat(0) = 1 passed / 0 failed,
 * PROCEDURECOMPLETE. The vehicle's pressure is left at the vacuum reached (plus the leak). */
#include "service.h"

enum { V_CHECK, V_CHECK_WAIT, V_HIGH_WAIT, V_TIME_WAIT, V_LEAKQ_WAIT, V_START, V_RUN, V_LEAK_RUN, V_LEAK_OK_WAIT, V_LEAK_END_WAIT, V_END, V_DONE };
static int st, leak;
static float minutes, p0;
static yf_timer tm;

static int vacuum(yf_step *c) {
    int a, show;
    float f;
    if (c->first) st = V_CHECK;
    switch (st) {
    case V_CHECK:
        yf_phase(FSID_VUOTO_CHECK_PRESSURE);
        st = V_CHECK_WAIT;
        return 0;
    case V_CHECK_WAIT:
        if (!yf_wait(yf_phase_ms())) return 0;
        p0 = yf_get("low_pressure", 0);
        if (p0 > 1.0f) {
            yf_step_dat(0, p0);
            yf_error(EWID_VACUUM_HIGHPRESSURE, BTN_OK);
            st = V_HIGH_WAIT;
            return 0;
        }
        if (yf_auto.active) {
            minutes = yf_auto.minutes;
            leak = 1;
            st = V_START;
        } else if (c->param == 1) {
            minutes = yf_setup("fTimeVacuum", 15);
            leak = 0;
            st = V_START;
        } else {
            yf_step_dat(0, yf_setup("fTimeVacuum", 15));
            yf_phase(FSID_VUOTO_TIME_REQUESTE);
            st = V_TIME_WAIT;
        }
        return 0;
    case V_HIGH_WAIT:
        if (yf_step_answer() < 0) return 0;
        yf_complete(PCID_ABORT_HP);
        return 1;
    case V_TIME_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        minutes = yf_user_value(IOTODLL_AD_FLOATVALUE1);
        if (minutes <= 0) minutes = yf_setup("fTimeVacuum", 15);
        yf_warning(EWID_VACUUM_LEAKREQUEST, BTN_OK | BTN_ESC);
        st = V_LEAKQ_WAIT;
        return 0;
    case V_LEAKQ_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        leak = a == 1;
        st = V_START;
        return 0;
    case V_START:
        if (p0 < -1.0f) p0 = -1.0f;
        yf_phase(FSID_VUOTO_START_VACUUM);
        yf_timer_start(&tm);
        st = V_RUN;
        return 0;
    case V_RUN:
        f = yf_timer_progress(&tm, yf_minutes_ms(minutes), &show);
        if (show) {
            /* the pressure falls fast, then slowly to the vacuum the pump reaches */
            float k = f * 4 > 1 ? 1 : f * 4;
            yf_step_dat(1, p0 + (yf_vacuum_bar() - p0) * k);
            yf_show(0, f * minutes * 60);
        }
        if (f < 1) return 0;
        yf_system_pressure(yf_vacuum_bar());
        yf_setup_add("fVacuumRunTime", minutes);
        yf_setup_add("fVacuumOilTime", minutes);
        if (!leak) {
            st = V_END;
            return 0;
        }
        yf_phase(FSID_VUOTO_LEAK_START);
        yf_timer_start(&tm);
        st = V_LEAK_RUN;
        return 0;
    case V_END: /* the end comes a phase after the last reading, which the page has then shown */
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_step_dat(0, 0);
        yf_complete(PCID_OK);
        return 1;
    case V_LEAK_RUN: {
        float rise = yf_get("leak_mbar", 0) / 1000.0f, lt = yf_setup("fTimeLeakTest", 5);
        if (yf_step_answer() == 2) { yf_complete(PCID_ABORT); return 1; }
        f = yf_timer_progress(&tm, yf_minutes_ms(lt), &show);
        if (show) {
            yf_step_dat(1, yf_vacuum_bar() + rise * f);
            yf_show(0, f * lt * 60);
        }
        if (f < 1) return 0;
        yf_system_pressure(yf_vacuum_bar() + rise);
        if (yf_leak_ok()) {
            yf_error(EWID_VACUUM_LEAK_OK, 0);
            st = V_LEAK_OK_WAIT;
        } else {
            yf_error(EWID_VACUUM_LEAKFAIL_END, BTN_OK);
            st = V_LEAK_END_WAIT;
        }
        return 0;
    }
    case V_LEAK_OK_WAIT:
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_error(EWID_VACUUM_END_MSG, 0); /* the page answers OK by itself */
        st = V_LEAK_END_WAIT;
        return 0;
    case V_LEAK_END_WAIT:
        if (yf_step_answer() < 0) return 0;
        if (yf_leak_ok()) {
            yf_step_dat(0, 1);
            yf_complete(PCID_OK);
        } else {
            yf_step_dat(0, 0);
            /* an automatic service does not charge a system that leaks */
            yf_auto.leak_failed = yf_auto.active;
            yf_complete(yf_auto.active ? PCID_ABORT : PCID_OK);
        }
        return 1;
    }
    return 1;
}

const step yf_s_vacuum[] = {START, CALL(vacuum), {OP_IDLE}};
