/* Internal declarations of the I/O board library stand-in (1234YFlib.dll; not the real thing). */
#ifndef YF_H
#define YF_H
#include "../common/unitfile.h"
#include "../coredll/coredll.h"
#include "codes.h"
#include <pthread.h>
#include <stdint.h>

/* Everything declared here stays inside the library; only the eac_* / eacPrn* / SoftwareProtection /
 * I007crypt entry points are exported. */
#pragma GCC visibility push(hidden)

/* UDT_IOVAL of modIo: the layout the app passes by reference (Integer, then Single). */
typedef struct { int32_t a; float s; } UDT_IOVAL;

#define N_ADC ADCVAL_last
#define N_DAT DATVAL_last
#define N_REF RefrigerantDataItemIndices_last
#define N_TYPES 16
#define N_QUALE 512

/* The unit's files that the library keeps or reads (in the unit's root). */
#define SENSORS_FILE "sensors.txt"
#define BOARD_FILE "board.txt"
#define BOARD_HEADER "# I/O board state (stand-in of 1234YFlib.dll): kept by the library"
/* Folder of the application, where bare file names (e.g. "R1234YF_values.ini") live. */
#define APP_DIR "NANDFlash/ac"

extern pthread_mutex_t yf_lock;

/* Pointers to the app's arrays (eac_SetMemory*), indexed by the id the app passed. */
extern UDT_IOVAL *yf_adc[N_ADC], *yf_dat[N_DAT], *yf_ref[N_REF];

/* Data table of eac_GetData/eac_SetData: two values per (type, quale). */
typedef struct { float f0, f1; int set; } yf_data;
extern yf_data yf_table[N_TYPES][N_QUALE];

/* Text returned by eac_GetString(0): a description of the current phase. */
extern char yf_phase_text[256];

/* sensors.c */
typedef struct { float value; int32_t raw; int valid; } yf_reading;
void yf_sensors_read(yf_reading out[N_ADC]);
int yf_sensor_extra(const char *key, float *v);
int yf_sensor_text(const char *key, char *out, size_t n);
int yf_sensor_set(const char *key, float v);

/* engine.c */
void yf_post_value(int msg, intptr_t lparam);
void yf_post_logic(int msg, intptr_t lparam);
void yf_post_key(intptr_t key);
int yf_engine_start(void);
void yf_engine_stop(void);
void yf_engine_run(int run);
int yf_engine_go(int proc, int param);
void yf_engine_user(int value);
void yf_engine_value(int quale, float value);
void yf_engine_abort(void);
void yf_adc_write(int ch, int32_t a, float v); /* under yf_lock */
void yf_adc_forget(int ch);                    /* under yf_lock: a new element was handed over */

/* board.c: the board's own state file */
void yf_board_file(char *p, size_t n);
long yf_board_get(const char *key, long def);
int yf_board_set(const char *key, long v);
int yf_board_text(const char *key, char *out, size_t n);

/* config.c: the configuration files the library writes when they are missing */
void yf_config_files(void);

/* power.c: programming of the power board's firmware */
int yf_power_change(uint16_t *p1, uint16_t *p2, uint16_t *p3);
int yf_power_loop(uint8_t *p0, uint16_t *p1, uint16_t *p2, uint16_t *p3);

/* data.c */
int yf_config_load(void);
float yf_value(int quale, float def);

/* ini.c */
int yf_ini_get(const char *path, const char *section, const char *key, char *out, size_t n);
int yf_ini_set(const char *path, const char *section, const char *key, const char *value);

/* lib.c: digital outputs */
uint32_t yf_outputs(void);
void yf_set_outputs(uint32_t v);

#pragma GCC visibility pop

#endif
