/* I/O board library stand-in (1234YFlib.dll; not the real thing): the steps of the procedure scripts that
 * the board's thread runs (engine.c). A procedure with a script of its own keeps it in proc_<name>.c. */
#ifndef SCRIPT_H
#define SCRIPT_H
#include "yf.h"

enum op {
    OP_END,       /* the script is over: the board stays in the procedure, idle */
    OP_LOGIC,     /* post MSG_AC_EU_LOGIC (a = IOMSG, b = parameter) */
    OP_WAIT_MS,   /* wait a ms */
    OP_WAIT_KEY,  /* wait sensors.txt key s seconds (a = default seconds) */
    OP_WAIT_USER, /* wait for the operator's answer (eac_SetValue AD_USER) */
    OP_WARNINGS,  /* for each code listed in sensors.txt key s: post _WARNING code, wait for the answer */
    OP_IDLE,      /* the procedure is over: back to IDLE */
    OP_COUNTDOWN, /* count sensors.txt key s seconds (b = default) down to 0: each second the seconds left go
                     into the app's gauDat(a) and MSG_AC_EU_VALUE (IOMSG.DATVALUECHANGED, a) is posted */
    OP_ASK,       /* post MSG_AC_EU_LOGIC (a = IOMSG, b = parameter) and wait for the operator's answer: OK (1)
                     goes on, Esc (2) ends the procedure with PROCEDURECOMPLETE(PCID.ABORT); other values
                     (the pages' notices, e.g. 4 or 9) are not answers */
    OP_CALL,      /* the procedure's own step fn (proc_<name>.c), run at every pass of the thread until it
                     returns where to go (see yf_step below) */
};
/* What a step fn is given: the time (ms), whether it is the step's first pass, the procedure's parameter. */
typedef struct { long long now; int first, param; } yf_step;
typedef struct { enum op op; int a, b; const char *s; int (*fn)(yf_step *); } step;

/* Return values of a step fn: stay on the step, go to the next one, end the procedure (back to IDLE); any
 * other value n moves n steps (negative: back). */
#define STAY 0
#define NEXT 1
#define DONE 10000


#define START {OP_LOGIC, IOMSG_PROCEDURESTART, 0, NULL}
#define COMPLETE(r) {OP_LOGIC, IOMSG_PROCEDURECOMPLETE, r, NULL}
/* The board's first message after PROCEDURESTART comes a little later: a page takes PROCEDURESTART in a
 * call that lets further messages through (Application.DoEvents) before it has moved on to wait for them. */
#define SETTLE {OP_WAIT_MS, 500}
#define CALL(f) {OP_CALL, 0, 0, NULL, f}
#define ASK(msg, code) {OP_ASK, msg, code, NULL}

#pragma GCC visibility push(hidden)
/* For step fns (called by the thread with yf_lock held): post a message after the pass, take the operator's
 * answer (1 OK, 2 Esc; -1 none yet), read and change a setup value (by its IOSETUPVAL number: yf_setup_id
 * gives it from its name), read and write a gauDat element. */
void yf_step_logic(int msg, intptr_t lp);
void yf_step_value(int msg, intptr_t lp);
int yf_step_answer(void);
int yf_setup_id(const char *name);
float yf_step_setup(int quale);
void yf_step_setup_set(int quale, float v);
void yf_step_dat(int i, float v);
float yf_step_dat_get(int i);
/* A reading of sensors.txt (a channel, ADCVAL) or another of its keys, def when the file has none. */
float yf_step_reading(int ch, float def);
float yf_step_key(const char *key, float def);
/* A value the program handed over with eac_SetValue(quale) since it was last taken: 1 and the value. */
int yf_step_take_value(int quale, float *v);
extern const step yf_s_install[];
extern const step yf_s_calibrationcheck[];
extern const step yf_s_cal_scale[], yf_s_cal_temperature[], yf_s_cal_autozero[], yf_s_cal_ul[], yf_s_settank_tare[];
extern const step yf_s_service_vacuum[], yf_s_service_leak[], yf_s_monitor[];
extern const step yf_s_helium[], yf_s_hp_test[], yf_s_vent_unit[], yf_s_vda_pressure[], yf_s_oil_inject[];
extern const step yf_s_airflow[];
const step *yf_collaudo(int trial);
extern const step yf_s_tankrefill[];
extern const step yf_s_introcheck[];
extern const step yf_s_hoseflush[];
extern const step yf_s_replacefilter[];
extern const step yf_s_changevacuumoil[];
extern const step yf_s_manualairpurge[];
extern const step yf_s_tuvfilterleakcheck[], yf_s_tuvpressuredecay[];
extern const step yf_s_vacuum[], yf_s_recovery[], yf_s_draining[], yf_s_automatic[], yf_s_charge[], yf_s_flush[];
/* service.c: told of each procedure the app starts (library lock held). */
void yf_service_go(int proc, int param);
#pragma GCC visibility pop
#endif
