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
 *   10 degrees from the reading is refused (_ERROR, PROCEDURECOMPLETE PCID.ABORT); else FASE_START 6 asks
 *   to confirm: OK writes the offset (gain 0.01 a count) and completes (PCID.OK), Esc aborts.
 * - IOPROC.TARATUREVELOCI (autozero of the four small scales): the operator's OK zeroes oil in, oil in 2,
 *   drained oil and dye at their present counts (PCID.OK); Esc aborts (PCID.ABORT). */
#include "script.h"
#include <math.h>

/* The board answers a value after a while (REPLY_MS), as its measurement takes: a page that is still
 * handling the key (a message box pumps the messages) must not get the answer before it waits for it. */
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

static int write_factors(int ch, float offset, float gain) {
    char path[PATH_MAX], v[64];
    const char *name = adc_name(ch);
    if (!name) return 0;
    uf_map("R1234YF_gz.ini", APP_DIR, path, sizeof path);
    snprintf(v, sizeof v, "%.6g;%.7g", offset, gain);
    return yf_ini_set(path, NULL, name, v);
}

static yf_reading reading(int ch) {
    yf_reading r[N_ADC];
    yf_sensors_read(r);
    return r[ch];
}

/* ---- scales ---- */
enum { SC_BEGIN = 1, SC_WEIGHTS, SC_WAIT, SC_COMPUTE, SC_ACCEPTED, SC_OK, SC_DONE, SC_REFUSED };
static struct { int ch, check, k; float w[3]; int32_t raw[3]; } sc;

static int sc_begin(yf_ctx *c) {
    sc.ch = c->param & 0xFFFF;
    sc.check = sc.ch == ADCVAL_B1_REFRIGERANTE || ((uint32_t)c->param & 0xFFFF0000u) == 0xFFFF0000u;
    sc.k = 0;
    return 1;
}

static int sc_weights(yf_ctx *c) {
    float v;
    if (!yf_take_value(IOTODLL_AD_FLOATVALUE1, &v)) return 0;
    sc.w[sc.k] = v;
    sc.raw[sc.k] = sc.ch < N_ADC ? reading(sc.ch).raw : 0;
    sc.k++;
    return sc.k >= (sc.check ? 3 : 2);
}

static int sc_compute(yf_ctx *c) {
    int ok = sc.raw[1] != sc.raw[0] && sc.w[1] > sc.w[0] && adc_name(sc.ch);
    float gain = 0, offset = 0;
    if (ok) {
        gain = (sc.w[1] - sc.w[0]) / (float)(sc.raw[1] - sc.raw[0]);
        offset = sc.w[0] - gain * (float)sc.raw[0];
        if (sc.check) ok = fabsf(gain * (float)sc.raw[2] + offset - sc.w[2]) <= 0.01f * (sc.w[1] - sc.w[0]);
    }
    if (ok && write_factors(sc.ch, offset, gain)) {
        yf_emit(c, 1, IOMSG_WARNING, 0x10000 | 175);
        c->next = SC_ACCEPTED;
    } else {
        yf_emit(c, 1, IOMSG_ERROR, 0x30000 | 176);
        c->next = SC_REFUSED;
    }
    return 1;
}

static int sc_refused(yf_ctx *c) {
    int u = yf_take_user();
    if (u < 0) return 0;
    if (u == 1) {
        yf_emit(c, 1, IOMSG_PROCEDURESTART, 0);
        c->next = SC_BEGIN;
    } else {
        yf_emit(c, 1, IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
        c->next = SC_DONE;
    }
    return 1;
}

const step yf_s_cal_scale[] = {START,                          /* 0 */
                               CALL(sc_begin),                 /* SC_BEGIN */
                               CALL(sc_weights),               /* SC_WEIGHTS */
                               {OP_WAIT_MS, REPLY_MS},         /* SC_WAIT */
                               CALL(sc_compute),               /* SC_COMPUTE */
                               {OP_WAIT_USER},                 /* SC_ACCEPTED */
                               COMPLETE(PCID_OK),              /* SC_OK */
                               {OP_IDLE},                      /* SC_DONE */
                               CALL(sc_refused)};              /* SC_REFUSED */

/* ---- temperature probes ---- */
enum { TE_DONE = 5 };
static struct { long long next_shown; float ref, offset; } te;

static int te_reference(yf_ctx *c) {
    yf_reading r = reading(c->param >= 0 && c->param < N_ADC ? c->param : ADCVAL_T1_AMBIENT);
    if (c->now >= te.next_shown) {
        yf_dat_write(0, (int32_t)r.value, r.value);
        yf_emit(c, 0, IOMSG_DATVALUECHANGED, 0);
        te.next_shown = c->now + 1000;
    }
    if (!yf_take_value(IOTODLL_AD_FLOATVALUE1, &te.ref)) return 0;
    te.next_shown = 0;
    return 1;
}

static int te_check(yf_ctx *c) {
    float v = te.ref;
    yf_reading r = reading(c->param >= 0 && c->param < N_ADC ? c->param : ADCVAL_T1_AMBIENT);
    if (!r.valid || !adc_name(c->param) || fabsf(v - r.value) > 10.0f) {
        yf_emit(c, 1, IOMSG_ERROR, 0);
        yf_emit(c, 1, IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
        c->next = TE_DONE;
        return 1;
    }
    te.offset = v - 0.01f * (float)r.raw;
    yf_emit(c, 1, IOMSG_FASE_START, 6);
    return 1;
}

static int te_confirm(yf_ctx *c) {
    int u = yf_take_user();
    if (u < 0) return 0;
    if (u == 1 && write_factors(c->param, te.offset, 0.01f)) yf_emit(c, 1, IOMSG_PROCEDURECOMPLETE, PCID_OK);
    else yf_emit(c, 1, IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
    c->next = TE_DONE;
    return 1;
}

const step yf_s_cal_temperature[] = {START, CALL(te_reference), {OP_WAIT_MS, REPLY_MS}, CALL(te_check), CALL(te_confirm),
                                     {OP_IDLE}};

/* ---- autozero of the small scales ---- */
static int az_user;

static int az_answer(yf_ctx *c) {
    (void)c;
    return (az_user = yf_take_user()) >= 0;
}

static int az_confirm(yf_ctx *c) {
    static const int scales[] = {ADCVAL_B2_OLIOIN, ADCVAL_B5_OLIOIN2, ADCVAL_B3_OLIOOUT, ADCVAL_B4_TRACCIANTE};
    int u = az_user, ok = 1;
    if (u == 1) {
        char path[PATH_MAX], v[64];
        uf_map("R1234YF_gz.ini", APP_DIR, path, sizeof path);
        for (size_t i = 0; i < sizeof scales / sizeof scales[0]; i++) {
            float gain = 0.01f, offset;
            if (yf_ini_get(path, NULL, adc_name(scales[i]), v, sizeof v) && strchr(v, ';'))
                gain = strtof(strchr(v, ';') + 1, NULL);
            offset = -gain * (float)reading(scales[i]).raw;
            ok = write_factors(scales[i], offset, gain) && ok;
        }
    }
    yf_emit(c, 1, IOMSG_PROCEDURECOMPLETE, u == 1 && ok ? PCID_OK : PCID_ABORT);
    return 1;
}

const step yf_s_cal_autozero[] = {START, CALL(az_answer), {OP_WAIT_MS, REPLY_MS}, CALL(az_confirm), {OP_IDLE}};
