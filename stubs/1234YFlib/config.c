/* I/O board library stand-in (1234YFlib.dll; not the real thing): the library's own configuration files in
 * the application folder. eac_ReadConfiguration writes the ones that are missing, as the application
 * expects of the library (Service > reset board memory deletes R1234YF_gz.ini and reads the configuration
 * again; after an update the start-up merges the kept settings into the files the library wrote):
 * R1234YF_values.ini with every setup value (IOSETUPVAL names, the values the library holds) and
 * R1234YF_gz.ini with the calibration of each reading (ADCVAL names, "offset;gain"; the stand-in's readings
 * come from sensors.txt and take no calibration: 0;1). */
#include "yf.h"

static const char *const ADC_NAMES[N_ADC] = {
    "B1_REFRIGERANTE", "B2_OLIOIN", "B4_TRACCIANTE", "B3_OLIOOUT", "P3_BOMBOLA", "P2_SEPARATORE", "P4_HP",
    "P1_LP", "T1_AMBIENT", "H_HUMIDITY", "T3_BOMBOLA", "P5_VACUUM", "B5_OLIOIN2"};

static FILE *create(const char *name) {
    char p[PATH_MAX];
    uf_map(name, APP_DIR, p, sizeof p);
    if (access(p, F_OK) == 0) return NULL;
    return fopen(p, "w");
}

/* Under yf_lock, after the values are loaded. */
void yf_config_files(void) {
    FILE *f = create("R1234YF_values.ini");
    if (f) {
        for (int i = 0; i < IOSETUPVAL_COUNT && i < N_QUALE; i++)
            fprintf(f, "%s=%.2f\r\n", IOSETUPVAL_NAMES[i], yf_table[TYPEDATA_VALUE][i].f0);
        fclose(f);
    }
    f = create("R1234YF_gz.ini");
    if (f) {
        for (int i = 0; i < N_ADC; i++) fprintf(f, "%s=0;1\r\n", ADC_NAMES[i]);
        fclose(f);
    }
}
