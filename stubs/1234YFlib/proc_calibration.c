/* I/O board library stand-in (1234YFlib.dll; not the real thing): the sensor calibrations of the Service ›
 * Calibrations pages. The board keeps its calibration factors in R1234YF_gz.ini of the application folder,
 * one line a channel, "<ADCVAL name>=<offset>;<gain>" (reading = counts x gain + offset); the program sums
 * the file into its checksum (R1234YFapp.ini CHECKSUM) once a calibration completes.
 * - IOPROC.TARATURE, param = the scale's ADCVAL (high 16 bits all set in the production test): the operator
 *   enters the reference weights one by one (eac_SetValue AD_FLOATVALUE1); the board takes the scale's
 *   counts (sensors.txt <name>.raw, else value x 100) at each. Two weights give gain and offset; the tank
 *   scale and the production test also check a third weight (within 1 % of the span). Accepted: the factors
 *   are written, _WARNING 175 (OK), the answer, PROCEDURECOMPLETE (PCID.OK). Refused (two equal counts, a
 *   second weight not above the first, a check weight out of tolerance): _ERROR 176 (OK retry, Esc leave);
 *   OK starts again (PROCEDURESTART), Esc ends with PROCEDURECOMPLETE (PCID.ABORT).
 * - IOPROC.TARATURETEMPERATURA, param = ADCVAL T1_AMBIENT or T3_BOMBOLA: the probe's reading goes to
 *   gauDat(0) each second (DATVALUECHANGED) until the operator enters the reference temperature; more than
 *   10 degrees from the reading is refused (_ERROR, then PROCEDURECOMPLETE PCID.ABORT); else FASE_START 6 asks
 *   to confirm: OK writes the offset (gain 0.01 a count) and completes (PCID.OK), Esc aborts.
 * - IOPROC.TARATUREVELOCI (autozero of the four small scales): the operator's OK zeroes oil in, oil in 2,
 *   drained oil and dye at their present counts (PCID.OK); Esc aborts (PCID.ABORT).
 * The board answers a value after REPLY_MS, as its measurement takes: a page still handling the key (its
 * message box pumps the messages) must not get the answer before it waits for it. */
#include "script.h"
#include <math.h>

#define REPLY_MS 1000

static const char *adc_name(int ch) {
    switch (ch) {
    case ADCVAL_B1_REFRIGERANTE: return "B1_REFRIGERANTE";
    case ADCVAL_B2_OLIOIN: return "B2_OLIOIN";
    case ADCVAL_B4_TRACCIANTE: return "B4_TRACCIANTE";
    case ADCVAL_B3_OLIOOUT: return "B3_OLIOOUT";
    case ADCVAL_B5_OLIOIN2: return "B5_OLIOIN2";
    case ADCVAL_T1_AMBIENT: return "T1_AMBIENT";
    case ADCVAL_T3_BOMBOLA: return "T3_BOMBOLA";
    }
    return NULL;
}

static void gz_path(char *p, size_t n) { uf_map("R1234YF_gz.ini", APP_DIR, p, n); }

static int write_factors(int ch, float offset, float gain) {
    char path[PATH_MAX], v[64];
    if (!adc_name(ch)) return 0;
    gz_path(path, sizeof path);
    snprintf(v, sizeof v, "%.6g;%.7g", offset, gain);
    return yf_ini_set(path, NULL, adc_name(ch), v);
}

static yf_reading reading(int ch) {
    yf_reading r[N_ADC];
    yf_reading none = {0, 0, 0};
    if (ch < 0 || ch >= N_ADC) return none;
    yf_sensors_read(r);
    return r[ch];
}

/* ---- scales ---- */
static struct { int ch, check, k; float w[3]; int32_t raw[3]; } sc;

static int sc_weights(yf_step *c) {
    float v;
    if (c->first) {
        sc.ch = c->param & 0xFFFF;
        sc.check = sc.ch == ADCVAL_B1_REFRIGERANTE || ((uint32_t)c->param & 0xFFFF0000u) == 0xFFFF0000u;
        sc.k = 0;
    }
    if (sc.k < (sc.check ? 3 : 2)) {
        if (!yf_step_take_value(IOTODLL_AD_FLOATVALUE1, &v)) return STAY;
        sc.w[sc.k] = v;
        sc.raw[sc.k] = reading(sc.ch).raw;
        sc.k++;
        return STAY;
    }
    return NEXT;
}

/* Accepted: on to the operator's OK (next steps); refused: to sc_refused (the last step). */
static int sc_compute(yf_step *c) {
    int ok = sc.raw[1] != sc.raw[0] && sc.w[1] > sc.w[0] && adc_name(sc.ch);
    float gain = 0, offset = 0;
    (void)c;
    if (ok) {
        gain = (sc.w[1] - sc.w[0]) / (float)(sc.raw[1] - sc.raw[0]);
        offset = sc.w[0] - gain * (float)sc.raw[0];
        if (sc.check) ok = fabsf(gain * (float)sc.raw[2] + offset - sc.w[2]) <= 0.01f * (sc.w[1] - sc.w[0]);
    }
    if (ok && write_factors(sc.ch, offset, gain)) {
        yf_step_logic(IOMSG_WARNING, 0x10000 | 175);
        return NEXT;
    }
    yf_step_logic(IOMSG_ERROR, 0x30000 | 176);
    return 4;
}

static int sc_refused(yf_step *c) {
    int a = yf_step_answer();
    (void)c;
    if (a < 0) return STAY;
    if (a != 1) {
        yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
        return DONE;
    }
    yf_step_logic(IOMSG_PROCEDURESTART, 0);
    return -6; /* the weights again */
}

const step yf_s_cal_scale[] = {START,
                               CALL(sc_weights),        /* 1 */
                               {OP_WAIT_MS, REPLY_MS},  /* 2 */
                               CALL(sc_compute),        /* 3 */
                               {OP_WAIT_USER},          /* 4 */
                               COMPLETE(PCID_OK),       /* 5 */
                               {OP_IDLE},               /* 6 */
                               CALL(sc_refused)};       /* 7 */

/* ---- temperature probes ---- */
static struct { long long next_shown; float ref, offset; } te;

static int te_reference(yf_step *c) {
    yf_reading r = reading(c->param);
    if (c->first) te.next_shown = 0;
    if (c->now >= te.next_shown) {
        yf_step_dat(0, r.value);
        yf_step_value(IOMSG_DATVALUECHANGED, 0);
        te.next_shown = c->now + 1000;
    }
    return yf_step_take_value(IOTODLL_AD_FLOATVALUE1, &te.ref) ? NEXT : STAY;
}

static int te_check(yf_step *c) {
    yf_reading r = reading(c->param);
    if (!r.valid || !adc_name(c->param) || fabsf(te.ref - r.value) > 10.0f) {
        yf_step_logic(IOMSG_ERROR, 0);
        return 2; /* the page shows the refusal (2 s), then the end */
    }
    te.offset = te.ref - 0.01f * (float)r.raw;
    yf_step_logic(IOMSG_FASE_START, 6);
    return NEXT;
}

static int te_confirm(yf_step *c) {
    int a = yf_step_answer();
    if (a < 0) return STAY;
    if (a == 1 && write_factors(c->param, te.offset, 0.01f)) yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_OK);
    else yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
    return DONE;
}

const step yf_s_cal_temperature[] = {START, CALL(te_reference), {OP_WAIT_MS, REPLY_MS}, CALL(te_check),
                                     CALL(te_confirm), {OP_WAIT_MS, 2500}, COMPLETE(PCID_ABORT), {OP_IDLE}};

/* ---- autozero of the small scales ---- */
static int az_user;

static int az_answer(yf_step *c) {
    (void)c;
    return (az_user = yf_step_answer()) >= 0 ? NEXT : STAY;
}

static int az_zero(yf_step *c) {
    static const int scales[] = {ADCVAL_B2_OLIOIN, ADCVAL_B5_OLIOIN2, ADCVAL_B3_OLIOOUT, ADCVAL_B4_TRACCIANTE};
    int ok = 1;
    (void)c;
    if (az_user == 1) {
        char path[PATH_MAX], v[64];
        gz_path(path, sizeof path);
        for (size_t i = 0; i < sizeof scales / sizeof scales[0]; i++) {
            float gain = 0.01f;
            if (yf_ini_get(path, NULL, adc_name(scales[i]), v, sizeof v) && strchr(v, ';'))
                gain = strtof(strchr(v, ';') + 1, NULL);
            ok = write_factors(scales[i], -gain * (float)reading(scales[i]).raw, gain) && ok;
        }
    }
    yf_step_logic(IOMSG_PROCEDURECOMPLETE, az_user == 1 && ok ? PCID_OK : PCID_ABORT);
    return DONE;
}

const step yf_s_cal_autozero[] = {START, CALL(az_answer), {OP_WAIT_MS, REPLY_MS}, CALL(az_zero)};
