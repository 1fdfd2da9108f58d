/* I/O board library stand-in (1234YFlib.dll; not the real thing): what the service procedures share
 * (service.c): the times of their phases, the vehicle's A/C system and the unit's tank and bottles as
 * sensors.txt holds them, the leak-test rule, and the amounts an automatic service or a charge keeps
 * between the pages of one service. */
#ifndef YF_SERVICE_H
#define YF_SERVICE_H
#include "script.h"

#pragma GCC visibility push(hidden)

/* Buttons shown with a _WARNING/_ERROR code (high 16 bits of its option). */
#define BTN_OK 0x10000
#define BTN_ESC 0x20000

/* A leak test fails when the system's pressure rises more than this during the test (mbar). */
#define LEAK_LIMIT_MBAR 5.0f

/* The steps run by the board's thread with the library's lock held (OP_CALL, script.h). */

/* Times (ms) from sensors.txt: phase_seconds (short phases, 1), transfer_seconds (moving refrigerant or
 * oil, 3), minute_seconds (how long one minute of vacuum or leak test lasts here, 1). */
long long yf_phase_ms(void);
long long yf_transfer_ms(void);
long long yf_minutes_ms(float minutes);
/* 1 once ms have passed since the first call after the last 1 (one wait at a time). */
int yf_wait(long long ms);

/* Messages of the procedure scripts (posted after the step). */
void yf_phase(int fsid);                  /* FASE_START */
void yf_warning(int code, int buttons);   /* _WARNING */
void yf_error(int code, int buttons);     /* _ERROR */
void yf_complete(int pcid);               /* PROCEDURECOMPLETE */
void yf_show(int slot, float v);          /* gauDat(slot) = v and DATVALUECHANGED(slot) */

/* A setup value (IOSETUPVAL) by name, def when it is 0 or unknown; and one changed in the library. */
float yf_setup(const char *name, float def);
void yf_setup_add(const char *name, float v);
/* A value the app sent with eac_SetValue (IOTODLL). */
float yf_user_value(int quale);

/* The vehicle and the unit (sensors.txt): vehicle_refrigerant (kg in the vehicle's A/C system, 0.6),
 * vehicle_oil (g of oil that a recovery drains from it, 12), leak_mbar (its pressure rise in a leak
 * test, 0), and the channels tank_weight, oil_in, oil_in2, dye, oil_out, low_pressure, high_pressure,
 * vacuum (absolute mbar a vacuum reaches). */
float yf_get(const char *key, float def);
void yf_put(const char *key, float v);
/* The system's pressure after a procedure (bar, relative): both service ports read it. */
void yf_system_pressure(float bar);
/* Refrigerant or oil on its way from one sensors.txt key to another (an empty name: none): yf_moving
 * records how much has moved so far, yf_moved writes it into the file. A procedure that ends before
 * (an abort) leaves what had moved: it is written when the next procedure starts. */
void yf_moving(const char *from, const char *to, float moved);
void yf_moved(void);
/* Pressure (bar, relative) a vacuum reaches. */
float yf_vacuum_bar(void);
int yf_leak_ok(void);

/* A timed phase: yf_timer_start, then yf_timer_progress gives the elapsed fraction of total ms (0..1)
 * and sets show every 500 ms and at the end (when the values are worth posting). */
typedef struct { long long t0, last; } yf_timer;
long long yf_ms(void);
void yf_timer_start(yf_timer *t);
float yf_timer_progress(yf_timer *t, long long total, int *show);
/* A step fn's run of the given minutes (started at the step's first pass), the seconds so far shown in
 * gauDat(0): 1 when over. */
int yf_timed_minutes(yf_step *c, yf_timer *t, float minutes);

/* Amounts of one service kept between its pages: the automatic service's (A00), and a charge that went
 * to the hose flush first. Cleared when the unit is back in standby. */
typedef struct {
    int active;
    float kg;      /* refrigerant to charge */
    float oil;     /* g of oil to inject, <= 0: none */
    float dye;     /* g of dye to inject, <= 0: none */
    float minutes; /* vacuum time */
    int mode;      /* hoses: 0 HP, 1 LP, 2 HP+LP */
    int leak_failed;
} yf_job;
extern yf_job yf_auto, yf_charge_job;
/* What the last recovery and oil drain took from the vehicle (kg, g): the charge proposes them. */
extern float yf_last_recovered, yf_last_drained;

#pragma GCC visibility pop
#endif
