/* I/O board library stand-in (1234YFlib.dll; not the real thing): the tare of the refrigerant tank,
 * IOPROC.SETTANK_TARE (wSetTankTare: Service > Set tank tare). The board asks for the automatic mode
 * (_WARNING 54, OK yes / Esc no).
 * - Automatic: it asks for the tank empty (_WARNING 55, OK), weighs (_WARNING 56, tare_seconds, 2): the tank
 *   must hold no refrigerant (sensors.txt tank_weight at most 0.2 kg, else the end as PCID.ABORT_SCALE_ERROR);
 *   the tare is what the scale carries, sensors.txt tank_gross (kg; the refrigerant plus the present tare
 *   when absent); _WARNING 57 (OK shown) and the end (PCID.OK).
 * - Manual: FASE_START SET_TANK_TARE_INPUT with the present tare in gauDat(0); the page writes the tare
 *   typed in into gauDat(0) and answers OK (Esc: the end as an abort).
 * The tare is setup value fTankTare (R1234YF_values.ini), which the program reads at start-up. */
#include "service.h"

static int ask_mode(yf_step *c) {
    (void)c;
    yf_phase(FSID_SET_TANK_TARE_START);
    yf_warning(54, BTN_OK | BTN_ESC);
    return NEXT;
}

static int mode(yf_step *c) {
    int a = yf_step_answer();
    (void)c;
    if (a < 0) return STAY;
    if (a == AD_USER_OK) {
        yf_warning(55, BTN_OK);
        return NEXT;
    }
    yf_step_dat(0, yf_setup("fTankTare", 0));
    yf_phase(FSID_SET_TANK_TARE_INPUT);
    return 6; /* manual */
}

static int weigh(yf_step *c) {
    float tare = yf_setup("fTankTare", 0), refrigerant = yf_step_reading(ADCVAL_B1_REFRIGERANTE, 0);
    if (c->first) yf_warning(56, 0);
    if (!yf_wait((long long)(yf_step_key("tare_seconds", 2.0f) * 1000))) return STAY;
    if (refrigerant > 0.2f) {
        yf_complete(PCID_ABORT_SCALE_ERROR);
        return DONE;
    }
    yf_step_setup_set(yf_setup_id("fTankTare"), yf_step_key("tank_gross", refrigerant + tare));
    yf_warning(57, BTN_OK);
    return NEXT;
}

static int manual(yf_step *c) {
    int a = yf_step_answer();
    (void)c;
    if (a < 0) return STAY;
    if (a != AD_USER_OK) {
        yf_complete(PCID_ABORT);
        return DONE;
    }
    yf_step_setup_set(yf_setup_id("fTankTare"), yf_step_dat_get(0));
    yf_complete(PCID_OK);
    return DONE;
}

const step yf_s_settank_tare[] = {START, SETTLE, CALL(ask_mode),
                                  CALL(mode),                   /* 3 */
                                  {OP_WAIT_USER},               /* 4: the tank emptied */
                                  CALL(weigh),                  /* 5 */
                                  {OP_WAIT_MS, 500},            /* 6 */
                                  COMPLETE(PCID_OK), {OP_IDLE},
                                  CALL(manual)};                /* 9 */
