/* I/O board library stand-in (1234YFlib.dll; not the real thing): the flushing of the vehicle's A/C
 * system, IOPROC.FLUSH (wFlush, page F00). Instructions (FLUSH_START_HELP: OK goes on, Esc aborts),
 * pressure check, vacuum with the time asked (VUOTO_TIME_REQUESTE, gauDat(0) = setup fVacuumTimeMinFlush
 * or fTimeVacuum; minutes from AD_FLOATVALUE1) and leak test (_ERROR wFlush ERR.VACUUMLEAK_TEST_SUCCESS or
 * VACUUMLEAK_TEST_FAIL); then 4 cycles (3 on SAE units) of charging setup fFlush_Charge_Refr kg (0.3 when
 * unset) from the tank into the system and recovering it (with what the vehicle held) back; the leak
 * result goes in gauDat(0) before the first charge; the oil flushed out (sensors.txt vehicle_oil) goes to
 * the drained-oil bottle; gauDat 0/1/2 = vacuum minutes, g of oil drained (twice), PROCEDURECOMPLETE. */
#include "service.h"

/* wFlush ERR codes (CODES-screens.md) */
#define VACUUMLEAK_TEST_SUCCESS 3
#define VACUUMLEAK_TEST_FAIL 4

enum {
    F_HELP, F_HELP_WAIT, F_PRESSURE, F_VCHECK, F_TIME_WAIT, F_VAC, F_LEAK, F_LEAK_FAIL_WAIT, F_CHARGE,
    F_CHARGE_WAIT, F_CHARGE_RUN, F_RCHECK, F_REC_RUN, F_RVAC, F_FINAL, F_DRAIN_RUN
};
static int st, cycle, cycles, leak_ok;
static float minutes, amount, recover, oil;
static yf_timer tm;

static int flush(yf_step *c) {
    int a, show;
    float f;
    if (c->first) st = F_HELP;
    switch (st) {
    case F_HELP:
        yf_phase(FSID_FLUSH_START_HELP);
        st = F_HELP_WAIT;
        return 0;
    case F_HELP_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        yf_phase(FSID_FLUSH_START_CHECK_PRESSURE);
        st = F_PRESSURE;
        return 0;
    case F_PRESSURE:
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_phase(FSID_VUOTO_CHECK_PRESSURE);
        st = F_VCHECK;
        return 0;
    case F_VCHECK:
        if (!yf_wait(yf_phase_ms())) return 0;
        yf_step_dat(0, yf_setup("fVacuumTimeMinFlush", yf_setup("fTimeVacuum", 15)));
        yf_phase(FSID_VUOTO_TIME_REQUESTE);
        st = F_TIME_WAIT;
        return 0;
    case F_TIME_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        minutes = yf_user_value(IOTODLL_AD_FLOATVALUE1);
        if (minutes <= 0) minutes = yf_setup("fTimeVacuum", 15);
        yf_phase(FSID_VUOTO_START_VACUUM);
        yf_timer_start(&tm);
        st = F_VAC;
        return 0;
    case F_VAC:
        f = yf_timer_progress(&tm, yf_minutes_ms(minutes), &show);
        if (show) {
            yf_step_dat(1, yf_vacuum_bar() * (f * 4 > 1 ? 1 : f * 4));
            yf_show(0, f * minutes * 60);
        }
        if (f < 1) return 0;
        yf_setup_add("fVacuumRunTime", minutes);
        yf_setup_add("fVacuumOilTime", minutes);
        yf_phase(FSID_VUOTO_LEAK_START);
        yf_timer_start(&tm);
        st = F_LEAK;
        return 0;
    case F_LEAK: {
        float lt = yf_setup("fTimeLeakTest", 5);
        f = yf_timer_progress(&tm, yf_minutes_ms(lt), &show);
        if (show) yf_show(0, f * lt * 60);
        if (f < 1) return 0;
        leak_ok = yf_leak_ok();
        if (leak_ok) {
            yf_error(VACUUMLEAK_TEST_SUCCESS, 0);
            st = F_CHARGE;
        } else {
            yf_error(VACUUMLEAK_TEST_FAIL, BTN_OK);
            st = F_LEAK_FAIL_WAIT;
        }
        cycle = 0;
        cycles = yf_setup("bSAE", 0) > 0.5f ? 3 : 4;
        amount = yf_setup("fFlush_Charge_Refr", 0.3f);
        return 0;
    }
    case F_LEAK_FAIL_WAIT:
        if (yf_step_answer() < 0) return 0;
        st = F_CHARGE;
        return 0;
    case F_CHARGE:
        if (!yf_wait(yf_phase_ms() > 500 ? yf_phase_ms() : 500)) return 0;
        yf_step_dat(0, leak_ok ? 1 : 0); /* the page takes the leak result with the first charge */
        yf_phase(FSID_CARICA_START_REFRIGERANTE);
        st = F_CHARGE_WAIT;
        return 0;
    case F_CHARGE_WAIT:
        if (!yf_wait(500)) return 0; /* the page has read gauDat(0) */
        yf_timer_start(&tm);
        st = F_CHARGE_RUN;
        return 0;
    case F_CHARGE_RUN:
        f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
        if (show) yf_show(0, amount * f);
        yf_moving("tank_weight", "vehicle_refrigerant", amount * f);
        if (f < 1) return 0;
        yf_moved();
        yf_phase(FSID_RECUPERO_CHKPRESSURE); /* the page keeps gauDat(0) as this cycle's charge */
        st = F_RCHECK;
        return 0;
    case F_RCHECK:
        if (!yf_wait(yf_phase_ms() > 500 ? yf_phase_ms() : 500)) return 0;
        recover = yf_get("vehicle_refrigerant", 0.6f); /* this cycle's charge, and what the vehicle held */
        if (recover < 0) recover = 0;
        yf_step_dat(0, 0);
        yf_phase(FSID_RECUPERO);
        yf_timer_start(&tm);
        st = F_REC_RUN;
        return 0;
    case F_REC_RUN:
        f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
        if (show) yf_show(0, recover * f);
        yf_moving("vehicle_refrigerant", "tank_weight", recover * f);
        if (f < 1) return 0;
        yf_moved();
        yf_setup_add("fFilterWeight", recover);
        yf_setup_add("fRefrigerant_Recovered", recover);
        yf_phase(FSID_RECUPERO_VUOTO);
        yf_timer_start(&tm);
        st = F_RVAC;
        return 0;
    case F_RVAC:
        f = yf_timer_progress(&tm, yf_phase_ms(), &show);
        if (show) {
            yf_step_dat(2, yf_vacuum_bar() * f);
            yf_show(1, f * yf_phase_ms() / 1000.0f);
        }
        if (f < 1) return 0;
        if (++cycle < cycles) {
            st = F_CHARGE;
            return 0;
        }
        yf_system_pressure(yf_vacuum_bar());
        yf_phase(FSID_RECUPERO_FINAL_CLEARING);
        st = F_FINAL;
        return 0;
    case F_FINAL:
        if (!yf_wait(yf_phase_ms())) return 0;
        oil = yf_get("vehicle_oil", 12);
        if (oil < 0) oil = 0;
        yf_phase(FSID_DRAIN_OIL);
        yf_timer_start(&tm);
        st = F_DRAIN_RUN;
        return 0;
    case F_DRAIN_RUN:
        f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
        yf_moving("vehicle_oil", "oil_out", oil * f);
        if (f < 1) return 0;
        yf_moved();
        yf_step_dat(0, minutes);
        yf_step_dat(1, oil);
        yf_step_dat(2, oil);
        yf_complete(PCID_OK);
        return 1;
    }
    return 1;
}

const step yf_s_flush[] = {START, CALL(flush), {OP_IDLE}};
