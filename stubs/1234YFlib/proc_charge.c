/* I/O board library stand-in (1234YFlib.dll; not the real thing): the charge, IOPROC.CHARGE (wCarica, page
 * C00; param PARAMCHARGE: 0 from the menu or a service, 1 again after the hose flush).
 * Amounts: in an automatic service those of A00 (yf_auto); after the hose flush those kept (yf_charge_job);
 * else CARICA_START_IN_KG with gauDat 0 the refrigerant proposed (kg: what the last recovery took), 1 the
 * oil and 2 the dye (g: what the last oil drain took, none), 7/8/9 the oil, POE oil and dye bottles (g),
 * 10 the refrigerant the tank can give (kg); on OK the page writes 0 the refrigerant (g), 1 the oil and 2
 * the dye (g, -1: none), 3 the hoses (Esc aborts). POE oil (setup bOilType) from the menu goes to the
 * hose flush first (CARICA_GO_HOSEFLUSH).
 * A system under pressure (low_pressure above 1 bar) is refused (_WARNING DENIED_BY_PRESSURE_REFRIG).
 * Outside an automatic service the pre-charge vacuum and its leak (pressure-rise) test run first
 * (PRECHARGE_VACUUM_START/PULLING/LEAK_TEST; a rise above the limit: _ERROR PRECHARGE_DECAYTEST_ERROR, OK
 * tests again, Esc aborts). Oil and dye injection (CARICA_START_OLIO_CHARGE, CARICA_START_TRACCIANTE_CHARGE:
 * the grams so far in gauDat(0); the bottles oil_in / oil_in2 / dye give them). With setup
 * bEnablePreCharge the pre-charge (fPreChargePercent of the amount) and its pressure-decay leak test
 * (CARICA_PRESSURE_CHECK, seconds left in gauDat(0); _ERROR CHARGE_DECAYTEST_ERROR, OK goes on, Esc
 * aborts). The charge (CARICA_START_REFRIGERANTE: kg so far in gauDat(0)) moves the refrigerant from
 * tank_weight to vehicle_refrigerant, at most what the tank gives (then _WARNING
 * CHARREQ_REFRIGCHARGED_TOOLOW_NOTOK); hose clearing; gauDat 0/1/2 = kg, g oil, g dye charged;
 * PROCEDURECOMPLETE. The vehicle's pressure becomes the tank's (tank_pressure). */
#include "service.h"

/* wCarica PROCIDMSG codes (CODES-screens.md) */
#define CHARGE_DECAYTEST_ERROR 1
#define PRECHARGE_DECAYTEST_ERROR 3
#define CHARREQ_REFRIGCHARGED_TOOLOW_NOTOK 24
#define DENIED_BY_PRESSURE_REFRIG 44

enum {
    C_START, C_ENTRY_WAIT, C_CHECK, C_DENIED_WAIT, C_PV_START, C_PV_PULL, C_PV_LEAK, C_PV_TEST, C_PV_FAIL_WAIT, C_OIL,
    C_OIL_RUN, C_DYE, C_DYE_RUN, C_PRE, C_PRE_RUN, C_DECAY, C_DECAY_WAIT, C_CHARGE, C_CHARGE_RUN, C_LOW_WAIT,
    C_CLEAR, C_CLEAR_WAIT
};
static int st;
static yf_job job;
static float done_kg, pre_kg;
static yf_timer tm;

static float available(void) {
    float kg = yf_get("tank_weight", 10) - yf_setup("fTankDeadSpace", 0);
    return kg > 0 ? kg : 0;
}

/* Amount moved in a timed transfer from one sensors.txt key to another, shown in gauDat(0) from base; 1
 * at the end (then written to the file). */
static int transfer(const char *from, const char *to, float base, float amount, float *now) {
    int show;
    float f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
    *now = base + amount * f;
    if (show) yf_show(0, *now);
    yf_moving(from, to, amount * f);
    if (f < 1) return 0;
    yf_moved();
    return 1;
}

static int charge(yf_step *c) {
    int a, show;
    float f, now;
    if (c->first) st = C_START;
    switch (st) {
    case C_START:
        done_kg = pre_kg = 0;
        if (yf_auto.active) {
            job = yf_auto;
            st = C_CHECK;
        } else if (yf_charge_job.active && c->param == 1) {
            job = yf_charge_job;
            st = C_CHECK;
        } else {
            yf_step_dat(0, yf_last_recovered > 0 ? yf_last_recovered : 0.5f);
            yf_step_dat(1, yf_last_drained);
            yf_step_dat(2, 0);
            yf_step_dat(7, yf_get("oil_in", 250));
            yf_step_dat(8, yf_get("oil_in2", 250));
            yf_step_dat(9, yf_get("dye", 150));
            yf_step_dat(10, available());
            yf_phase(FSID_CARICA_START_IN_KG);
            st = C_ENTRY_WAIT;
        }
        return 0;
    case C_ENTRY_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        memset(&job, 0, sizeof job);
        job.active = 1;
        job.kg = yf_step_dat_get(0) / 1000.0f;
        job.oil = yf_step_dat_get(1);
        job.dye = yf_step_dat_get(2);
        job.mode = (int)yf_step_dat_get(3);
        if (c->param == 0 && yf_setup("bOilType", 0) > 0.5f) {
            yf_charge_job = job;
            yf_phase(FSID_CARICA_GO_HOSEFLUSH);
            return 1;
        }
        st = C_CHECK;
        return 0;
    case C_CHECK:
        memset(&yf_charge_job, 0, sizeof yf_charge_job);
        if (yf_get("low_pressure", 0) > 1.0f) {
            yf_warning(DENIED_BY_PRESSURE_REFRIG, BTN_OK);
            st = C_DENIED_WAIT;
        } else
            st = yf_auto.active ? C_OIL : C_PV_START;
        return 0;
    case C_DENIED_WAIT:
        if (yf_step_answer() < 0) return 0;
        yf_complete(PCID_ABORT);
        return 1;
    case C_PV_START:
        yf_phase(FSID_PRECHARGE_VACUUM_START);
        st = C_PV_PULL;
        return 0;
    case C_PV_PULL:
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_phase(FSID_PRECHARGE_VACUUM_PULLING);
        yf_timer_start(&tm);
        st = C_PV_LEAK;
        return 0;
    case C_PV_LEAK:
        f = yf_timer_progress(&tm, yf_minutes_ms(1), &show);
        if (show) yf_show(0, f * 60);
        if (f < 1) return 0;
        yf_system_pressure(yf_vacuum_bar());
        yf_phase(FSID_PRECHARGE_VACUUM_LEAK_TEST);
        yf_timer_start(&tm);
        st = C_PV_TEST;
        return 0;
    case C_PV_TEST:
        f = yf_timer_progress(&tm, yf_minutes_ms(yf_setup("fTimeLeakTest", 5)), &show);
        if (f < 1) return 0;
        yf_system_pressure(yf_vacuum_bar() + yf_get("leak_mbar", 0) / 1000.0f);
        if (yf_leak_ok()) {
            st = C_OIL;
            return 0;
        }
        yf_error(PRECHARGE_DECAYTEST_ERROR, BTN_OK | BTN_ESC);
        st = C_PV_FAIL_WAIT;
        return 0;
    case C_PV_FAIL_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        yf_phase(FSID_PRECHARGE_VACUUM_LEAK_TEST); /* again */
        yf_timer_start(&tm);
        st = C_PV_TEST;
        return 0;
    case C_OIL:
        if (job.oil > 0) {
            yf_phase(FSID_CARICA_START_OLIO_CHARGE);
            yf_timer_start(&tm);
            st = C_OIL_RUN;
        } else
            st = C_DYE;
        return 0;
    case C_OIL_RUN: {
        const char *bottle = yf_setup("bOilType", 0) > 0.5f ? "oil_in2" : "oil_in";
        if (!transfer(bottle, "vehicle_oil", 0, job.oil, &now)) return 0;
        st = C_DYE;
        return 0;
    }
    case C_DYE:
        if (job.dye > 0) {
            yf_phase(FSID_CARICA_START_TRACCIANTE_CHARGE);
            yf_timer_start(&tm);
            st = C_DYE_RUN;
        } else
            st = C_PRE;
        return 0;
    case C_DYE_RUN:
        if (!transfer("dye", "", 0, job.dye, &now)) return 0;
        st = C_PRE;
        return 0;
    case C_PRE:
        if (job.kg > available()) {
            yf_warning(CHARREQ_REFRIGCHARGED_TOOLOW_NOTOK, BTN_OK);
            job.kg = available();
            st = C_LOW_WAIT;
            return 0;
        }
        if (yf_setup("bEnablePreCharge", 0) > 0.5f) {
            pre_kg = job.kg * yf_setup("fPreChargePercent", 10) / 100.0f;
            yf_step_dat(0, 0);
            yf_phase(FSID_PRECARICA_START_REFRIGERANTE);
            yf_timer_start(&tm);
            st = C_PRE_RUN;
        } else
            st = C_CHARGE;
        return 0;
    case C_LOW_WAIT:
        if (yf_step_answer() < 0) return 0;
        st = C_CHARGE;
        return 0;
    case C_PRE_RUN:
        if (!transfer("tank_weight", "vehicle_refrigerant", 0, pre_kg, &now)) return 0;
        done_kg = pre_kg;
        yf_phase(FSID_CARICA_PRESSURE_CHECK);
        yf_timer_start(&tm);
        st = C_DECAY;
        return 0;
    case C_DECAY: {
        float lt = yf_setup("fTimeLeakTest", 5);
        f = yf_timer_progress(&tm, yf_minutes_ms(lt), &show);
        if (show) yf_show(0, (1 - f) * lt * 60);
        if (f < 1) return 0;
        if (yf_leak_ok()) { st = C_CHARGE; return 0; }
        yf_error(CHARGE_DECAYTEST_ERROR, BTN_OK | BTN_ESC);
        st = C_DECAY_WAIT;
        return 0;
    }
    case C_DECAY_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        st = C_CHARGE;
        return 0;
    case C_CHARGE:
        yf_step_dat(0, done_kg);
        yf_phase(FSID_CARICA_START_REFRIGERANTE);
        yf_timer_start(&tm);
        st = C_CHARGE_RUN;
        return 0;
    case C_CHARGE_RUN:
        if (!transfer("tank_weight", "vehicle_refrigerant", pre_kg, job.kg - pre_kg, &now)) return 0;
        done_kg = job.kg;
        yf_system_pressure(yf_get("tank_pressure", 6));
        yf_setup_add("fRefrigerant_Charged", job.kg);
        st = C_CLEAR;
        return 0;
    case C_CLEAR:
        yf_phase(FSID_CARICA_HOSE_CLEAR);
        st = C_CLEAR_WAIT;
        return 0;
    case C_CLEAR_WAIT:
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_step_dat(0, done_kg);
        yf_step_dat(1, job.oil > 0 ? job.oil : 0);
        yf_step_dat(2, job.dye > 0 ? job.dye : 0);
        yf_complete(PCID_OK);
        return 1;
    }
    return 1;
}

const step yf_s_charge[] = {START, CALL(charge), {OP_IDLE}};
