/* I/O board library stand-in (1234YFlib.dll; not the real thing): the calibration check of the scale,
 * IOPROC.CALIBRATION_CHECK (wCalibrationCheck, Settings > Calibration check). The board asks for the reference
 * weight on the scale (_WARNING CALIBRATION_CHECK_PAN_ON_SCALE, OK and Esc shown; Esc ends the procedure),
 * weighs it (CALIBRATION_CHECK_STARTED) and compares what the scale reads with the reference weight: within
 * 1 % it reports CALIBRATION_CHECK_COMPLETE, else the alarm CALIBRATION_CHECK_ERROR; each waits for OK.
 * sensors.txt: calibration_check_reference (kg, 5) is the reference weight, calibration_check_reading (kg, the
 * reference weight) what the scale reads with it on. */
#include "script.h"

#define FSID_CALIBRATION_CHECK_START 105
enum { CC_ERROR = 0, CC_PAN_ON_SCALE = 0, CC_STARTED = 1, CC_COMPLETE = 2 };
#define OK_ESC 0x30000
#define OK_ONLY 0x10000

/* Within 1 %: COMPLETE and the next step; else the alarm and the steps after the passing ones. */
static int weigh(yf_step *c) {
    float ref = yf_step_key("calibration_check_reference", 5);
    float reading = yf_step_key("calibration_check_reading", ref);
    float d = reading > ref ? reading - ref : ref - reading;
    if (d <= ref / 100) {
        yf_step_logic(IOMSG_WARNING, OK_ONLY | CC_COMPLETE);
        return NEXT;
    }
    yf_step_logic(IOMSG_ERROR, OK_ONLY | CC_ERROR);
    return 4;
}

const step yf_s_calibrationcheck[] = {START,
                                      SETTLE,
                                      {OP_LOGIC, IOMSG_FASE_START, FSID_CALIBRATION_CHECK_START, NULL},
                                      ASK(IOMSG_WARNING, OK_ESC | CC_PAN_ON_SCALE),
                                      {OP_LOGIC, IOMSG_WARNING, CC_STARTED, NULL},
                                      {OP_WAIT_MS, 2000},
                                      CALL(weigh),
                                      {OP_WAIT_USER}, /* passed */
                                      COMPLETE(PCID_OK),
                                      {OP_IDLE},
                                      {OP_WAIT_USER}, /* calibration error */
                                      COMPLETE(PCID_ABORT),
                                      {OP_IDLE}};
