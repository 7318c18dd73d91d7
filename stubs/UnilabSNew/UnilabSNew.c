/*
 * Stand-in for the native fluid-property libraries UnilabSNew.Dll and TeltavelSNew.DLL, which
 * CDriverFluidi reaches through Declare (ModDichiarazioni.vb, CDriverFluidi.vb). Written from the
 * callers: each routine writes the file that its callers then read, in the layout that
 * CDriverFluidi.CFluidoPuro.Carica parses, and sets ier to 0 (1 when the file cannot be written).
 * The property engine itself is not here: no property is computed.
 *
 * Strings come as char* (Ansi) with their length, paths as the callers build them, with "\";
 * built with gcc into libUnilabSNew.so, which DBDriverMDB.dll.config maps both names to.
 *
 * A pure fluid file (CRLF lines):
 *   0    {title}, then blanks where the caller writes " (file name)"
 *   1-4  XMIN, XMAX, TFREEZE, then PMOLARE (points) or the heading POLINOMI (coefficients)
 *   5-9  coefficients: index in columns 1-10, A B C D in 11-27, 29-45, 47-63, 65-81
 *   5    heading PUNTI, then from 6 one line per point: index in 1-10, T in 11-27, then
 *        V1 V2 DH1 DH2 (liquid) or V2 DH1 DH2 (gas) 18 columns apart; then END SECTION
 */
#define _GNU_SOURCE
#include <locale.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define PUNTI 13
#define VALORI 5   /* per point: T, V1, V2, DH1, DH2 */
#define PROPRIETA 5
#define COEFFICIENTI 4   /* per property: A, B, C, D */

/* The path with "/" for "\". */
static void percorso(char *dest, size_t size, const char *path)
{
    size_t i;
    for (i = 0; path[i] != '\0' && i < size - 1; i++)
        dest[i] = path[i] == '\\' ? '/' : path[i];
    dest[i] = '\0';
}

/* Numbers with "." as decimal separator, whatever the locale of the process. */
static FILE *apri(const char *path, const char *modo, locale_t *vecchio)
{
    char nome[4096];
    static locale_t c_locale;
    if (c_locale == (locale_t)0)
        c_locale = newlocale(LC_NUMERIC_MASK, "C", (locale_t)0);
    *vecchio = uselocale(c_locale);
    percorso(nome, sizeof nome, path);
    return fopen(nome, modo);
}

static void chiudi(FILE *f, locale_t vecchio)
{
    if (f != NULL)
        fclose(f);
    uselocale(vecchio);
}

static FILE *intestazione(const char *path, const char *titolo, double tmin, double tmax, double tfreeze, locale_t *vecchio)
{
    FILE *f = apri(path, "wb", vecchio);
    if (f == NULL)
        return NULL;
    fprintf(f, "{%s}%40s\r\n", titolo, "");
    fprintf(f, "XMIN    %.6f\r\nXMAX    %.6f\r\nTFREEZE %.6f\r\n", tmin, tmax, tfreeze);
    return f;
}

static void polinomi(FILE *f, const double *coef)
{
    int p, c;
    fprintf(f, "POLINOMI\r\n");
    for (p = 0; p < PROPRIETA; p++) {
        fprintf(f, "%10d", p + 1);
        for (c = 0; c < COEFFICIENTI; c++)
            fprintf(f, "%s%17.8E", c == 0 ? "" : " ", coef[p * COEFFICIENTI + c]);
        fprintf(f, "\r\n");
    }
    fprintf(f, "END SECTION\r\n");
}

/* The table holds 13 points; the first all-zero point ends it. A gas has no V1. */
static void crea_puro_tabella(const double *tab, const double *pm, const double *tmin, const double *tmax, const double *tfreeze, int32_t *ier, const char *path, int gas)
{
    locale_t vecchio;
    int p, v;
    FILE *f = intestazione(path, gas ? "GAS PURO" : "LIQUIDO PURO", *tmin, *tmax, *tfreeze, &vecchio);
    *ier = f == NULL;
    if (f != NULL) {
        fprintf(f, "PMOLARE %.6f\r\nPUNTI\r\n", *pm);
        for (p = 0; p < PUNTI; p++) {
            const double *punto = tab + p * VALORI;
            if (punto[0] == 0 && punto[1] == 0 && punto[2] == 0 && punto[3] == 0 && punto[4] == 0)
                break;
            fprintf(f, "%10d%17.8E", p + 1, punto[0]);
            for (v = gas ? 2 : 1; v < VALORI; v++)
                fprintf(f, " %17.8E", punto[v]);
            fprintf(f, "\r\n");
        }
        fprintf(f, "END SECTION\r\n");
    }
    chiudi(f, vecchio);
}

static void crea_puro_polinomi(const double *coef, const double *tmin, const double *tmax, const double *tfreeze, int32_t *ier, const char *path, int gas)
{
    locale_t vecchio;
    FILE *f = intestazione(path, gas ? "GAS PURO" : "LIQUIDO PURO", *tmin, *tmax, *tfreeze, &vecchio);
    *ier = f == NULL;
    if (f != NULL)
        polinomi(f, coef);
    chiudi(f, vecchio);
}

void CREAFLUIDOPUROT(double *tab, double *pm, double *tmin, double *tmax, double *tfreeze, int32_t *ind, int32_t *ier, const char *path, int32_t len)
{
    crea_puro_tabella(tab, pm, tmin, tmax, tfreeze, ier, path, 0);
}

void CREAGASPUROT(double *tab, double *pm, double *tmin, double *tmax, double *tfreeze, int32_t *ind, int32_t *ier, const char *path, int32_t len)
{
    crea_puro_tabella(tab, pm, tmin, tmax, tfreeze, ier, path, 1);
}

void CREAFLUIDOPURO(double *coef, double *tmin, double *tmax, double *tfreeze, int32_t *ind, int32_t *ier, const char *path, int32_t len)
{
    crea_puro_polinomi(coef, tmin, tmax, tfreeze, ier, path, 0);
}

void CREAGASPURO(double *coef, double *tmin, double *tmax, double *tfreeze, int32_t *ind, int32_t *ier, const char *path, int32_t len)
{
    crea_puro_polinomi(coef, tmin, tmax, tfreeze, ier, path, 1);
}

/*
 * The mixture described by the composition file (line 1 the description, then STARTCOMP, the
 * components, ENDCOMP), built as <folder of the composition file>\..\mixtures\<description>.MIX:
 * the description, the kind of percentages (1 by weight, 2 by volume), then the composition.
 */
static void crea_miscela(int32_t tipo, const char *path)
{
    char nome[4096], riga[4096], mix[2 * 4096 + 32];
    char *barra;
    locale_t vecchio;
    FILE *out = NULL, *in = apri(path, "rb", &vecchio);
    if (in != NULL && fgets(riga, sizeof riga, in) != NULL) {
        riga[strcspn(riga, "\r\n")] = '\0';
        percorso(nome, sizeof nome, path);
        barra = strrchr(nome, '/');
        if (barra != NULL && riga[0] != '\0') {
            *barra = '\0';
            snprintf(mix, sizeof mix, "%s/../mixtures/%s.MIX", nome, riga);
            out = fopen(mix, "wb");
        }
        if (out != NULL) {
            fprintf(out, "%s\r\nTIPO %d\r\n", riga, tipo);
            while (fgets(riga, sizeof riga, in) != NULL)
                fputs(riga, out);
            fclose(out);
        }
    }
    chiudi(in, vecchio);
}

void CREAMISCELA(const char *path, int32_t len)
{
    crea_miscela(1, path);
}

void CREAMISCELANEW(int32_t *itipo, const char *path, int32_t len)
{
    crea_miscela(*itipo, path);
}

/*
 * TeltavelSNew.DLL (VB Long arguments): the custom fluid file, with the molar mass, the
 * critical pressure and temperature, the freezing temperature and the coefficients, laid out
 * as those of CREAFLUIDOPURO (5 properties of 4 coefficients).
 */
static void crea_custom(double *coef, float *pm, float *pc, float *tc, float *tfrez, int64_t *ier, const char *path)
{
    locale_t vecchio;
    FILE *f = apri(path, "wb", &vecchio);
    *ier = f == NULL;
    if (f != NULL) {
        fprintf(f, "{FLUIDO CUSTOM}\r\nPMOLARE %.6f\r\nPCRIT   %.6f\r\nTCRIT   %.6f\r\nTFREEZE %.6f\r\n", *pm, *pc, *tc, *tfrez);
        polinomi(f, coef);
    }
    chiudi(f, vecchio);
}

void CREAICHEMA(double *coef, float *pm, float *pc, float *tc, float *tfrez, int64_t *ind, int64_t *ier, const char *path, int64_t len)
{
    crea_custom(coef, pm, pc, tc, tfrez, ier, path);
}

void CREACUSTOM(double *coef, float *pm, float *pc, float *tc, float *tfrez, int64_t *ind, int64_t *ier, const char *path, int64_t len)
{
    crea_custom(coef, pm, pc, tc, tfrez, ier, path);
}
