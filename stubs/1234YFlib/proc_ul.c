/* I/O board library stand-in (1234YFlib.dll; not the real thing): the UL (digital pot) of the tank scale's
 * amplifier, IOPROC.CAL_UL (wSetUL: Service > Set UL, and at boot when the pot is not calibrated). The board
 * shows the pot (FASE_START CAL_UL_START, gauDat(1) = board.txt eeprom_dp_1, 128 when absent) and asks for
 * the UL sample weight on the tank scale (_WARNING ECD.CAL_MIN = 0, OK and Esc; gauDat(0) = the weight,
 * sensors.txt ul_sample_weight, 10 kg). At OK it measures (_WARNING CAL_MEASUREMENT = 2, FASE_START
 * CAL_UL_PROCEDURE, ul_seconds, 2): the tank scale's rise since the question (sensors.txt tank_weight) must
 * be the sample weight within 5 %, else _ERROR ERR_WRONG_CALIBRATION_WEIGHT = 6 (OK) and the end as an
 * abort; the pot that gives the weight is 128 x sample / rise (above 255: _ERROR ERR_OVER_LIMIT = 5). It
 * then asks to save it (_WARNING CAL_CONFIRM = 1, OK and Esc; gauDat(1) = the pot): OK writes eeprom_dp_1
 * and the calibrated flag eeprom_dp_2 = 1 (read at boot through IOUTILITY.DIGITAL_POT) and completes
 * (PCID.OK); Esc ends as an abort. */
#include "service.h"
#include <math.h>

static float sample, before;
static int pot;

static int prepare(yf_step *c) {
    (void)c;
    sample = yf_step_key("ul_sample_weight", 10.0f);
    before = yf_step_reading(ADCVAL_B1_REFRIGERANTE, 0);
    yf_show(1, (float)yf_board_get("eeprom_dp_1", 128));
    yf_phase(FSID_CAL_UL_START);
    yf_step_dat(0, sample);
    return NEXT;
}

static int measure(yf_step *c) {
    float rise;
    if (c->first) {
        yf_warning(2, 0);
        yf_phase(FSID_CAL_UL_PROCEDURE);
    }
    if (!yf_wait((long long)(yf_step_key("ul_seconds", 2.0f) * 1000))) return STAY;
    rise = yf_step_reading(ADCVAL_B1_REFRIGERANTE, 0) - before;
    if (fabsf(rise - sample) > 0.05f * sample || rise <= 0) {
        yf_error(6, BTN_OK);
        return 5; /* the answer, then the end as an abort */
    }
    pot = (int)(128.0f * sample / rise + 0.5f);
    if (pot > 255) {
        yf_error(5, BTN_OK);
        return 5;
    }
    yf_show(1, (float)pot);
    return NEXT;
}

static int save(yf_step *c) {
    (void)c;
    yf_board_set("eeprom_dp_1", pot);
    yf_board_set("eeprom_dp_2", 1);
    return NEXT;
}

const step yf_s_cal_ul[] = {START, SETTLE, CALL(prepare),
                            ASK(IOMSG_WARNING, BTN_OK | BTN_ESC | 0), /* 3: the sample weight on; Esc ends */
                            CALL(measure),                            /* 4 */
                            ASK(IOMSG_WARNING, BTN_OK | BTN_ESC | 1), /* 5: save? */
                            CALL(save),                               /* 6 */
                            COMPLETE(PCID_OK), {OP_IDLE},
                            {OP_WAIT_USER},                           /* 9: after an error */
                            COMPLETE(PCID_ABORT), {OP_IDLE}};
