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
    OP_CALL,      /* a step written in C (fn): called on every pass of the board's thread until it returns 1 */
};
typedef struct yf_ctx yf_ctx;
typedef int (*yf_step_fn)(yf_ctx *c);
typedef struct { enum op op; int a, b; const char *s; yf_step_fn fn; } step;

/* What an OP_CALL step gets (the board's thread, yf_lock held): the procedure, its parameter, the step,
 * the time. It returns 0 to be called again on the next pass, 1 when it is done; then the script goes on
 * at c->next (the following step unless the call sets it). */
struct yf_ctx {
    int proc, param, pc, next;
    const step *s;
    long long now; /* ms */
    void *out;     /* messages to post (engine) */
};
#define CALL(f) {OP_CALL, 0, 0, NULL, f}
/* Posts MSG_AC_EU_LOGIC (logic 1) or MSG_AC_EU_VALUE (logic 0) once the pass is over. */
void yf_emit(yf_ctx *c, int logic, int msg, intptr_t lp);
/* The operator's answer (eac_SetValue AD_USER) not yet taken, or -1; taking it clears it. */
int yf_take_user(void);
/* A value the program handed over with eac_SetValue(quale) since it was last taken: 1 and the value. */
int yf_take_value(int quale, float *v);
/* Writes gauDat(i) of the program (a, s) as the board does. */
void yf_dat_write(int i, int32_t a, float s);

#define START {OP_LOGIC, IOMSG_PROCEDURESTART, 0, NULL}
#define COMPLETE(r) {OP_LOGIC, IOMSG_PROCEDURECOMPLETE, r, NULL}

#pragma GCC visibility push(hidden)
extern const step yf_s_install[];
extern const step yf_s_cal_scale[], yf_s_cal_temperature[], yf_s_cal_autozero[];
#pragma GCC visibility pop
#endif
