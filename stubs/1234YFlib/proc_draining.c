/* I/O board library stand-in (1234YFlib.dll; not the real thing): the oil drain, IOPROC.SCARICOOLIO
 * (wScaricoOlio, page SCA, after a recovery). Bottle check (with setup fDrainOil_OilOut_max set, an
 * oil_out bottle above it gives _WARNING DRAINOIL_OUTOIL: OK goes on, Esc aborts), the drain moves
 * sensors.txt vehicle_oil into the drained-oil bottle (oil_out) over transfer_seconds; gauDat(1) = grams
 * drained, gauDat(2) = the same (above 0: the drain succeeded), PROCEDURECOMPLETE. */
#include "service.h"

enum { D_CHECK, D_CHECK_WAIT, D_FULL_WAIT, D_RUN_START, D_RUN };
static int st;
static float g;
static yf_timer tm;

float yf_last_drained;

static int draining(yf_step *c) {
    int a, show;
    float f, max;
    if (c->first) st = D_CHECK;
    switch (st) {
    case D_CHECK:
        yf_phase(FSID_DRAIN_OIL_CHKBOTT);
        st = D_CHECK_WAIT;
        return 0;
    case D_CHECK_WAIT:
        if (!yf_wait(yf_phase_ms())) return 0;
        max = yf_setup("fDrainOil_OilOut_max", 0);
        if (max > 0 && yf_get("oil_out", 50) > max) {
            yf_warning(EWID_DRAINOIL_OUTOIL, BTN_OK | BTN_ESC);
            st = D_FULL_WAIT;
        } else
            st = D_RUN_START;
        return 0;
    case D_FULL_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        st = D_RUN_START;
        return 0;
    case D_RUN_START:
        g = yf_get("vehicle_oil", 12);
        if (g < 0) g = 0;
        yf_phase(FSID_DRAIN_OIL);
        yf_timer_start(&tm);
        st = D_RUN;
        return 0;
    case D_RUN:
        f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
        yf_moving("vehicle_oil", "oil_out", g * f);
        if (f < 1) return 0;
        yf_moved();
        yf_last_drained = g;
        yf_step_dat(1, g);
        yf_step_dat(2, g);
        yf_complete(PCID_OK);
        return 1;
    }
    return 1;
}

const step yf_s_draining[] = {START, CALL(draining), {OP_IDLE}};
