/* I/O board library stand-in (1234YFlib.dll; not the real thing): the automatic service's entry page,
 * IOPROC.AUTOMATIC (wAutomatica, page A00). Before AUTOMATIC_ENTER_VALUE the proposals and limits go into
 * gauDat (wAutomatica IDDATI): 1 the refrigerant (kg), 8 and 0 the vacuum time (setup fTimeVacuum), 2 the
 * oil and 3 the dye (g: what the last oil drain took), 4/5/6 the oil, POE oil and dye bottles (g), 7 the
 * refrigerant the tank can give (kg). On OK the page writes back 1 the refrigerant (g), 0 the vacuum
 * minutes, 2 the oil and 3 the dye (g, -1: none), 8 the hoses; they are kept (yf_auto) for the pages of
 * the service (R00, SCA, V00, C00). POE oil (setup bOilType) asks for the hose flush (_WARNING
 * IOWARNINGOPT.CHECKOILTYPE: OK: AUTOMATIC_GO_HOSEFLUSH); an empty vehicle (no vehicle_refrigerant and no
 * pressure) skips to the vacuum (AUTOMATIC_SKIP_TO_VACUUM), else AUTOMATIC_PROCEDURE_START. Esc aborts. */
#include "service.h"

#define IOWARNINGOPT_CHECKOILTYPE 0

enum { A_ENTRY, A_ENTRY_WAIT, A_POE_WAIT, A_GO };
static int st;

static int automatic(yf_step *c) {
    int a;
    if (c->first) st = A_ENTRY;
    switch (st) {
    case A_ENTRY: {
        float minutes = yf_setup("fTimeVacuum", 15);
        memset(&yf_auto, 0, sizeof yf_auto);
        yf_step_dat(1, yf_last_recovered > 0 ? yf_last_recovered : 0.5f);
        yf_step_dat(8, minutes);
        yf_step_dat(0, minutes);
        yf_step_dat(2, yf_last_drained);
        yf_step_dat(3, 0);
        yf_step_dat(4, yf_get("oil_in", 250));
        yf_step_dat(5, yf_get("oil_in2", 250));
        yf_step_dat(6, yf_get("dye", 150));
        yf_step_dat(7, yf_get("tank_weight", 10) - yf_setup("fTankDeadSpace", 0));
        yf_phase(FSID_AUTOMATIC_ENTER_VALUE);
        st = A_ENTRY_WAIT;
        return 0;
    }
    case A_ENTRY_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a != 1) { yf_complete(PCID_ABORT); return 1; }
        yf_auto.kg = yf_step_dat_get(1) / 1000.0f;
        yf_auto.minutes = yf_step_dat_get(0);
        yf_auto.oil = yf_step_dat_get(2);
        yf_auto.dye = yf_step_dat_get(3);
        yf_auto.mode = (int)yf_step_dat_get(8);
        if (yf_auto.minutes <= 0) yf_auto.minutes = yf_setup("fTimeVacuum", 15);
        yf_auto.active = 1;
        if (yf_setup("bOilType", 0) > 0.5f && yf_setup("bSAE", 0) < 0.5f) {
            yf_warning(IOWARNINGOPT_CHECKOILTYPE, BTN_OK | BTN_ESC);
            st = A_POE_WAIT;
        } else
            st = A_GO;
        return 0;
    case A_POE_WAIT:
        if ((a = yf_step_answer()) < 0) return 0;
        if (a == 1) { yf_phase(FSID_AUTOMATIC_GO_HOSEFLUSH); return 1; }
        st = A_GO;
        return 0;
    case A_GO:
        if (yf_get("vehicle_refrigerant", 0.6f) <= 0.0005f && yf_get("low_pressure", 0) <= 0.1f)
            yf_phase(FSID_AUTOMATIC_SKIP_TO_VACUUM);
        else
            yf_phase(FSID_AUTOMATIC_PROCEDURE_START);
        return 1;
    }
    return 1;
}

const step yf_s_automatic[] = {START, CALL(automatic), {OP_IDLE}};
