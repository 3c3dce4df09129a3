/*
 * Plain stand-in for the native corrosion engine mc-corrsim.dll (not the real engine).
 * Built by stubs/corrsim/corrsim.proj with gcc into libmc-corrsim.so; Mono maps the names
 * "mc-corrsim.dll", ".\mc-corrsim.dll" and ".\mc-corrsim_legacy.dll" onto this one library (see the
 * .dll.config files beside this file), so Corrsim, LegacyCorrsim and InhibitedPointModel share state.
 *
 * It exports every *_F entry point that basemodel/fortran/CorrSim.vb, LegacyCorrsim.vb and
 * point/InhibitedPointModel.vb declare, in their calling shapes: ByRef scalars and arrays arrive
 * as pointers (Integer = int32, Boolean = 4-byte BOOL), strings as a NUL-terminated char* plus a
 * length passed by value. The legacy library's nine-argument setCompositionData_F is reached
 * through the dllmap entry that renames it to setCompositionDataLegacy_F.
 *
 * Everything it reports is computed from the inputs it was given:
 *  - transient run: a de Waard-Milliams style CO2 rate (with the de Waard-Lotz pH correction and
 *    fugacity) in series with the de Waard mass-transfer limit, plus mass-transfer-limited H2S,
 *    HAc and O2 terms; a surface proton balance gives the surface pH; an iron carbonate film
 *    (Sun-Nesic solubility and precipitation kinetics) and an FeS film grow and are undermined,
 *    changing the surface porosity, which cuts the rate; TLC uses Fe2+ removal by condensation;
 *    an adsorbed inhibitor (Langmuir, Temkin or Dhar-Flory-Huggins coverage) lowers the rate;
 *  - inhibited steady state: an Evans diagram (Tafel kinetics with limiting currents) swept in
 *    potential and written to "Polarization output.output".
 *
 * Units in: temperature degC, pressures bar, diameter/film height m, density kg/m3, viscosity
 * Pa.s, velocity m/s, wall shear stress Pa, concentrations mol/L, diffusion coefficients m2/s,
 * condensation rate g/m2/s, duration hours, output interval in time steps.
 * Units out: getSimulationTime hours; corrosion rate mm/y; precipitation rates kmol/m2/s;
 * distance m. The .output file: time in minutes, layer depths in m, concentrations kmol/m3,
 * fluxes kmol/m2/s (positive away from the steel), numbers in en-US form.
 */
#define _GNU_SOURCE
#include <locale.h>
#include <math.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))

#define NSPEC 22 /* NameList.WATER_SPECS_LIST */
#define NY 21    /* grid nodes from the steel surface into the bulk */
#define MAXPATH 4096

enum { H, OH, CO2, H2CO3, HCO3, CO3, FE2, HAC, AC, H2S, HS, S2, NA, CL, CA2, BA2, K, SO4, MG2, SR2, O2, NH4 };

static const char *SPEC_NAME[NSPEC] = {"H+", "OH-", "CO2", "H2CO3", "HCO3-", "CO32-", "Fe2+", "HAc", "Ac-", "H2S", "HS-",
                                       "S2-", "Na+", "Cl-", "Ca2+", "Ba2+", "K+", "SO42-", "Mg2+", "Sr2+", "O2", "NH4+"};
/* Diffusion coefficients at 25 degC (m2/s), used when the caller gives none. */
static const double SPEC_D25[NSPEC] = {9.31e-9, 5.27e-9, 1.92e-9, 2.0e-9, 1.185e-9, 0.923e-9, 0.719e-9, 1.21e-9,
                                       1.089e-9, 1.61e-9, 1.731e-9, 1.0e-9, 1.334e-9, 2.032e-9, 0.792e-9, 0.847e-9,
                                       1.957e-9, 1.065e-9, 0.706e-9, 0.791e-9, 2.42e-9, 1.957e-9};

static const double RGAS = 8.314462618, FARADAY = 96485.33212, SEC_YEAR = 3.1536e7;
static const double M_FE = 0.055845, RHO_FE = 7870.0, M_FECO3 = 0.115854, RHO_FECO3 = 3900.0, M_FES = 0.087910,
                    RHO_FES = 4300.0;
#define K_CR (M_FE / RHO_FE * 1000.0 * SEC_YEAR) /* mm/y per mol Fe/m2/s */

typedef struct {
    /* files */
    char dir[MAXPATH], caseName[MAXPATH], outName[MAXPATH], sep[16];
    int interval, outputMode, genOutput, traceLevel, traceUnit;
    /* case, TLC, flow */
    int corrType, nSteel;
    double tempC, pressure, pH;
    double condRate, dropRadius;
    int condRegime;
    double diam, pCO2, pH2S, pHAc, rhoW, muW, velocity, filmHeight, tauW;
    int flowType;
    /* composition, by WATER_SPECS_LIST position */
    int present[NSPEC], charge[NSPEC], aggression;
    double conc[NSPEC], diff[NSPEC];
    double reO2, shO2, scO2;
    double durationH;
    int steady;
    int nOut, outIdx[NSPEC];
    /* inhibitor */
    int inhSet, inhMode, steelType, isotherm;
    double inhConc, ssc, kad, delta, dGa, dGc;
    /* results */
    double tMin, cr, surfPh, porC, porS, prC, prS, penetration, porArr[NY];
    /* control */
    int stop, pause;
} Engine;

static Engine E;
static int E_ready = 0;
static pthread_mutex_t g_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_mutex_t g_run = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_cond = PTHREAD_COND_INITIALIZER;

/* Clears the inputs and results. The case folder, case and output file names and the trace
 * settings stay: the callers name the files before they hand over the data (initData first). */
static void reset_locked(void) {
    char dir[MAXPATH], caseName[MAXPATH], outName[MAXPATH];
    int level = E.traceLevel, unit = E.traceUnit;
    memcpy(dir, E.dir, MAXPATH);
    memcpy(caseName, E.caseName, MAXPATH);
    memcpy(outName, E.outName, MAXPATH);
    memset(&E, 0, sizeof E);
    memcpy(E.dir, dir, MAXPATH);
    memcpy(E.caseName, caseName, MAXPATH);
    memcpy(E.outName, outName, MAXPATH);
    E.traceLevel = level;
    E.traceUnit = unit;
    strcpy(E.sep, ",");
    E.interval = 1;
    E.genOutput = 1;
    E.porC = E.porS = 1.0;
    for (int i = 0; i < NY; i++) E.porArr[i] = 1.0;
    E_ready = 1;
}

static void ensure_locked(void) {
    if (!E_ready) reset_locked();
}

static void trace(const Engine *e, const char *fmt, double a, double b, double c) {
    if (e->traceLevel <= 0) return;
    FILE *f = e->traceUnit == 6 ? stdout : stderr;
    fprintf(f, "corrsim stand-in: ");
    fprintf(f, fmt, a, b, c);
    fputc('\n', f);
    fflush(f);
}

/* Copies a caller's string, dropping Fortran-style trailing blanks. The NUL terminator that the
 * marshaller adds is used; the length argument counts UTF-16 chars and may differ from bytes. */
static void copy_str(char *dst, size_t cap, const char *src) {
    if (!src) {
        dst[0] = 0;
        return;
    }
    size_t n = strlen(src);
    while (n > 0 && (src[n - 1] == ' ' || src[n - 1] == '\t')) n--;
    if (n >= cap) n = cap - 1;
    memcpy(dst, src, n);
    dst[n] = 0;
}

static void join_path(char *out, const char *dir, const char *name) {
    size_t n = strlen(dir);
    if (name[0] == '/' || n == 0)
        snprintf(out, MAXPATH, "%s", name);
    else if (dir[n - 1] == '/' || dir[n - 1] == '\\')
        snprintf(out, MAXPATH, "%s%s", dir, name);
    else
        snprintf(out, MAXPATH, "%s/%s", dir, name);
}

/* ---------------------------------------------------------------- properties and equilibria */

static double water_visc(double tK) { return 2.414e-5 * pow(10.0, 247.8 / (tK - 140.0)); }

typedef struct {
    double tK, rho, mu, I, fCO2, Ksol, Kca, Kbi, Khy, Kw, Ksp, KspFeS, kH2S, D[NSPEC], km[NSPEC];
} Props;

static double km_of(const Engine *e, const Props *p, double D) {
    double Sc = p->mu / (p->rho * D);
    if (e->tauW > 0) return 0.0889 * sqrt(e->tauW / p->rho) * pow(Sc, -0.704);
    if (e->velocity > 0 && e->diam > 0) {
        double Re = p->rho * e->velocity * e->diam / p->mu;
        double Sh = Re >= 2300.0 ? 0.0165 * pow(Re, 0.86) * pow(Sc, 0.33) : 3.66;
        return Sh * D / e->diam;
    }
    if (e->filmHeight > 0) return D / e->filmHeight;
    if (e->diam > 0) return D / (e->diam / 2.0);
    return 0.0;
}

static void props(const Engine *e, Props *p) {
    p->tK = e->tempC + 273.15;
    p->rho = e->rhoW > 0 ? e->rhoW : 1000.0;
    p->mu = e->muW > 0 ? e->muW : water_visc(p->tK);
    double I = 0;
    for (int i = 0; i < NSPEC; i++)
        if (e->present[i]) I += 0.5 * e->conc[i] * e->charge[i] * e->charge[i];
    p->I = I;
    /* de Waard-Lotz fugacity coefficient; Oddo-Tomson carbonic constants (T in degF, p in psi) */
    double P = e->pressure > 0 ? e->pressure : e->pCO2 + e->pH2S;
    p->fCO2 = e->pCO2 * pow(10.0, fmin(P, 250.0) * (0.0031 - 1.4 / p->tK));
    double Tf = 1.8 * e->tempC + 32.0, psi = P * 14.5038;
    p->Ksol = 14.5 / 1.00258 * pow(10.0, -(2.27 + 5.65e-3 * Tf - 8.06e-6 * Tf * Tf + 0.075 * I));
    p->Kca = 387.6 * pow(10.0, -(6.41 - 1.594e-3 * Tf + 8.52e-6 * Tf * Tf - 3.07e-5 * psi - 0.4772 * sqrt(I) + 0.118 * I));
    p->Kbi = pow(10.0, -(10.61 - 4.97e-3 * Tf + 1.331e-5 * Tf * Tf - 2.624e-5 * psi - 1.166 * sqrt(I) + 0.3466 * I));
    p->Khy = 2.58e-3;
    p->Kw = pow(10.0, -(4470.99 / p->tK - 6.0875 + 0.01706 * p->tK));
    /* Sun-Nesic FeCO3 solubility; Benning mackinawite; H2S Henry constant (mol/L/bar) */
    p->Ksp = pow(10.0, -59.3498 - 0.041377 * p->tK - 2.1963 / p->tK + 24.5724 * log10(p->tK) + 2.518 * sqrt(I) - 0.657 * I);
    p->KspFeS = pow(10.0, 2848.779 / p->tK - 6.347);
    p->kH2S = 0.1 * exp(2100.0 * (1.0 / p->tK - 1.0 / 298.15));
    double se = p->tK / 298.15 * water_visc(298.15) / p->mu; /* Stokes-Einstein */
    for (int i = 0; i < NSPEC; i++) {
        p->D[i] = (e->present[i] && e->diff[i] > 0 ? e->diff[i] : SPEC_D25[i]) * se;
        p->km[i] = km_of(e, p, p->D[i]);
    }
}

/* Bulk concentrations (mol/L): the composition's values, else the equilibria from the gas. */
static void bulk(const Engine *e, const Props *p, double *cb) {
    double pH = e->pH;
    double cCO2 = p->Ksol * p->fCO2;
    if (pH <= 0) pH = cCO2 > 0 ? -log10(sqrt(p->Kca * p->Khy * cCO2)) : -0.5 * log10(p->Kw);
    for (int i = 0; i < NSPEC; i++) cb[i] = e->present[i] ? e->conc[i] : 0.0;
    double cH = pow(10.0, -pH);
    cb[H] = cH;
    if (!e->present[OH]) cb[OH] = p->Kw / cH;
    if (!e->present[CO2]) cb[CO2] = cCO2;
    if (!e->present[H2CO3]) cb[H2CO3] = p->Khy * cb[CO2];
    if (!e->present[HCO3]) cb[HCO3] = p->Kca * cb[H2CO3] / cH;
    if (!e->present[CO3]) cb[CO3] = p->Kbi * cb[HCO3] / cH;
    if (!e->present[H2S]) cb[H2S] = p->kH2S * e->pH2S;
}

/* ---------------------------------------------------------------- inhibitor */

static double coverage(const Engine *e) {
    double c = e->inhConc;
    if (e->ssc > 0 && c > e->ssc) c = e->ssc; /* above the CMC the monomer concentration stays put */
    double x = e->kad * c;
    if (x <= 0) return 0.0;
    if (e->isotherm == 0) return x / (1.0 + x); /* Langmuir */
    double d = e->delta > 0 ? e->delta : 1.0;
    if (e->isotherm == 1) return fmax(0.0, fmin(1.0, log(1.0 + x) / d)); /* Temkin */
    /* Dhar-Flory-Huggins: K c = theta / (exp(d - 1) (1 - theta)^d), solved by bisection */
    double lo = 0, hi = 1;
    for (int it = 0; it < 100; it++) {
        double th = 0.5 * (lo + hi);
        if (th / (exp(d - 1.0) * pow(1.0 - th, d)) < x) lo = th; else hi = th;
    }
    return 0.5 * (lo + hi);
}

/* Anodic and cathodic factors: the covered fraction reacts slower by exp(-dG/RT). */
static void inhibitor_factors(const Engine *e, double tK, double *fa, double *fc) {
    *fa = *fc = 1.0;
    if (!e->inhSet) return;
    double th = coverage(e);
    *fa = (1.0 - th) + th * exp(-e->dGa / (RGAS * tK));
    *fc = (1.0 - th) + th * exp(-e->dGc / (RGAS * tK));
}

/* Chemical-reaction limiting current of H2CO3 reduction (A/m2), set by the CO2 hydration rate. */
static double h2co3_reaction_limit(const Props *p, double cCO2) {
    double kf = pow(10.0, 329.85 - 110.541 * log10(p->tK) - 17265.4 / p->tK);
    return 1000.0 * FARADAY * cCO2 * sqrt(p->D[H2CO3] * p->Khy * kf);
}

/* ---------------------------------------------------------------- surface state */

/* Surface H+ (mol/L) from the proton demand Np (kmol/m2/s): H+ and HCO3- formation carry it. */
static double surface_h(double cHb, double cHCO3b, double RH, double RHCO3, double Np) {
    if (!isfinite(RH) || Np <= 0) return cHb;
    double lo = 1e-14, hi = cHb;
    for (int it = 0; it < 200; it++) {
        double x = sqrt(lo * hi);
        double supply = (cHb - x) / RH + (isfinite(RHCO3) ? cHCO3b * (cHb / x - 1.0) / RHCO3 : 0.0);
        if (supply > Np) lo = x; else hi = x;
    }
    return sqrt(lo * hi);
}

typedef struct {
    double cr, flux, fluxCO2, fluxH2S, cHs, cFes, cCO3s, sC, sS, prC, prS, L, eps;
} Step;

/* Rates of one step for film porosities porC/porS and film solid thickness L. */
static void rates(const Engine *e, const Props *p, const double *cb, double porC, double porS, double L, Step *s) {
    double eps = fmax(porC * porS, 1e-6), tort = pow(eps, 1.5);
    double fa, fc;
    inhibitor_factors(e, p->tK, &fa, &fc);
    double finh = e->inhSet && e->inhMode == 0 ? pow(fa, 0.75) * pow(fc, 0.25) : 1.0;
    double R[NSPEC];
    for (int i = 0; i < NSPEC; i++) R[i] = (p->km[i] > 0 ? 1.0 / p->km[i] : INFINITY) + L / (p->D[i] * tort);
    double pHb = -log10(cb[H]);
    memset(s, 0, sizeof *s);
    s->L = L;
    s->eps = eps;
    if (e->corrType == 2) { /* TLC: condensate saturated with FeCO3, Fe2+ carried off by condensation */
        double K1 = p->Kca * p->Khy * p->Ksol, f = fmax(p->fCO2, 1e-12);
        double cFe = cbrt(p->Ksp * K1 * f / (4.0 * p->Kbi));
        double cH = K1 * f / (2.0 * cFe);
        double pHc = -log10(cH), pHco2 = -log10(sqrt(K1 * f));
        double vr = pow(10.0, 4.93 - 1119.0 / p->tK + 0.58 * log10(f) - 0.34 * (pHc - pHco2));
        double q = e->condRate * 1e-3 / p->rho; /* m3 water / m2 / s */
        s->fluxCO2 = fmin(vr * finh / K_CR, q * cFe * 1000.0);
        s->flux = s->fluxCO2;
        s->cr = s->flux * K_CR;
        s->cHs = cH;
        s->cFes = cFe;
        s->cCO3s = p->Ksp / cFe;
        s->sC = 1.0;
        return;
    }
    double crCO2 = 0.0;
    if (p->fCO2 > 0) {
        double pHco2 = -log10(sqrt(p->Kca * p->Khy * p->Ksol * p->fCO2));
        double pHeff = pHb - (e->corrType == 4 ? 0.5 * e->aggression : 0.0); /* MIC: acid under the biofilm */
        double vr = pow(10.0, 4.93 - 1119.0 / p->tK + 0.58 * log10(p->fCO2) - 0.34 * (pHeff - pHco2)) * eps * finh;
        /* de Waard mass-transfer limit with flow; without flow H+ diffusion plus the CO2 hydration limit */
        double vm = e->velocity > 0 && e->diam > 0
                        ? 2.45 * pow(e->velocity, 0.8) / pow(e->diam, 0.2) * p->fCO2
                        : K_CR * (isfinite(R[H]) ? 1000.0 * cb[H] / R[H] / 2.0 : 0.0) +
                              K_CR * h2co3_reaction_limit(p, cb[CO2]) / (2.0 * FARADAY);
        vm /= 1.0 + p->km[H2CO3] * L / (p->D[H2CO3] * tort);
        crCO2 = 1.0 / (1.0 / vr + 1.0 / vm);
    } else if (isfinite(R[H])) { /* no CO2: H+ reduction at its limiting current */
        crCO2 = K_CR * 1000.0 * cb[H] / R[H] / 2.0 * finh;
    }
    s->fluxCO2 = crCO2 / K_CR;
    s->fluxH2S = isfinite(R[H2S]) ? 1000.0 * cb[H2S] / R[H2S] * finh : 0.0;
    double fluxHAc = isfinite(R[HAC]) ? 1000.0 * cb[HAC] / R[HAC] / 2.0 * finh : 0.0;
    double fluxO2 = isfinite(R[O2]) ? 2000.0 * cb[O2] / R[O2] * finh : 0.0;
    if (e->shO2 > 0 && e->diam > 0 && cb[O2] > 0) /* the caller's O2 Sherwood number */
        fluxO2 = 2000.0 * cb[O2] / (e->diam / (e->shO2 * p->D[O2]) + L / (p->D[O2] * tort)) * finh;
    s->flux = s->fluxCO2 + s->fluxH2S + fluxHAc + fluxO2; /* mol Fe / m2 / s */
    s->cr = s->flux * K_CR;
    /* protons consumed by CO2/H+ and O2 reduction, 2 per Fe; kmol/m2/s */
    double Np = 2.0 * (s->fluxCO2 + fluxO2) / 1000.0;
    s->cHs = surface_h(cb[H], cb[HCO3], R[H], R[HCO3], Np);
    double ratio = cb[H] / s->cHs;
    s->cCO3s = cb[CO3] * ratio * ratio;
    /* surface Fe2+ with FeCO3 precipitation solved implicitly (Sun-Nesic kinetics) */
    double J = s->flux / 1000.0, RFe = isfinite(R[FE2]) ? R[FE2] : L / (p->D[FE2] * tort);
    double kpr = exp(28.2 - 64851.0 / (RGAS * p->tK));
    double cFe = cb[FE2] + J * RFe;
    if (cFe * s->cCO3s > p->Ksp) {
        cFe = (cb[FE2] + (J + kpr * p->Ksp) * RFe) / (1.0 + kpr * s->cCO3s * RFe);
        s->prC = fmax(0.0, kpr * (cFe * s->cCO3s - p->Ksp));
    }
    s->cFes = cFe;
    s->sC = cFe * s->cCO3s / p->Ksp;
    double cH2Ss = cb[H2S];
    s->sS = cH2Ss > 0 ? cFe * cH2Ss / (s->cHs * s->cHs * p->KspFeS) : 0.0;
    if (s->sS > 1.0) s->prS = s->fluxH2S / 1000.0 * (1.0 - 1.0 / s->sS);
}

/* ---------------------------------------------------------------- output */

typedef struct {
    FILE *f;
    const char *sep;
} Out;

static void out_row(Out *o, const double *v, int n) {
    for (int i = 0; i < n; i++) {
        double x = isfinite(v[i]) ? v[i] : 0.0;
        if (i) fputs(o->sep, o->f);
        fprintf(o->f, "%.9g", x);
    }
    fputc('\n', o->f);
}

/* Node profile of species i: two resistances in series (film, then liquid), constant flux. */
static void profile(const Props *p, const double *x, double L, double tort, double cs, double cb, int i, double *c,
                    double *flux) {
    double Rf = L / (p->D[i] * tort), dl = p->km[i] > 0 ? p->D[i] / p->km[i] : INFINITY;
    double Rl = isfinite(dl) ? dl / p->D[i] : INFINITY, Rt = Rf + Rl;
    double ci = isfinite(Rt) && Rt > 0 ? cs + (cb - cs) * Rf / Rt : cs;
    double N = isfinite(Rt) && Rt > 0 ? -(cb - cs) / Rt : 0.0;
    for (int j = 0; j < NY; j++) {
        if (L > 0 && x[j] <= L) c[j] = cs + (ci - cs) * x[j] / L;
        else if (isfinite(dl) && x[j] <= L + dl) c[j] = ci + (cb - ci) * (x[j] - L) / dl;
        else c[j] = isfinite(dl) ? cb : ci;
        flux[j] = N;
    }
}

static double surface_conc(int i, const double *cb, const Step *s) {
    double r = cb[H] / s->cHs;
    switch (i) {
    case H: return s->cHs;
    case OH: case HCO3: case HS: case AC: return cb[i] * r;
    case CO3: case S2: return cb[i] * r * r;
    case FE2: return s->cFes;
    case HAC: case H2S: case O2: return 0.0; /* reduced at their limiting currents */
    default: return cb[i];
    }
}

static void write_loop(Out *o, const Engine *e, const Props *p, const double *x, const double *cb, const Step *s, int n,
                       double tMin, double dtMin, int fields) {
    fprintf(o->f, "#Loop %d\n", n);
    double st = s->flux > 0 ? (s->prC + s->prS) * 1000.0 / s->flux : 0.0;
    double v8[8] = {tMin, s->cr, st, s->sC, s->sS, s->prC, s->prS, dtMin};
    double v6[6] = {tMin, s->cr, st, s->sC, s->prC + s->prS, dtMin};
    double v5[5] = {tMin, s->cr, st, s->sC, dtMin};
    if (fields == 8) out_row(o, v8, 8);
    else if (fields == 5) out_row(o, v5, 5);
    else out_row(o, v6, 6);
    double tort = pow(s->eps, 1.5), por[NY], ph[NY], c[NY], fl[NY];
    profile(p, x, s->L, tort, s->cHs, cb[H], H, c, fl);
    for (int j = 0; j < NY; j++) {
        por[j] = s->L > 0 && x[j] <= s->L ? s->eps : 1.0;
        ph[j] = -log10(c[j]);
    }
    out_row(o, por, NY);
    out_row(o, ph, NY);
    for (int k = 0; k < e->nOut; k++) {
        int i = e->outIdx[k];
        profile(p, x, s->L, tort, surface_conc(i, cb, s), cb[i], i, c, fl);
        out_row(o, c, NY);
        out_row(o, fl, NY);
    }
    fputc('\n', o->f);
    fflush(o->f);
}

/* ---------------------------------------------------------------- polarization (steady state) */

static void steady_state(Engine *e, const Props *p, const double *cb) {
    double tK = p->tK, b = 2.303 * RGAS * tK / FARADAY, ba = b / 1.5, bc = b / 0.5;
    double arr = 1.0 / tK - 1.0 / 293.15;
    double fa, fc;
    inhibitor_factors(e, tK, &fa, &fc);
    double cH = cb[H], pH = -log10(cH);
    double i0Fe = 1.0 * exp(-37500.0 / RGAS * arr), ErevFe = -0.488, ErevH = -b * pH;
    double i0H = 0.03 * sqrt(cH / 1e-4) * exp(-30000.0 / RGAS * arr);
    double i0H2CO3 = 0.06 * (cb[H2CO3] / 1e-4) * pow(cH / 1e-5, -0.5) * exp(-50000.0 / RGAS * arr);
    double i0H2O = 3e-5 * exp(-30000.0 / RGAS * arr);
    double i0HAc = 0.03 * sqrt(cb[HAC] / 1e-4) * exp(-30000.0 / RGAS * arr);
    double i0H2S = 0.03 * sqrt(cb[H2S] / 1e-4) * exp(-30000.0 / RGAS * arr);
    double limH = 1000.0 * FARADAY * p->km[H] * cH, limHAc = 1000.0 * FARADAY * p->km[HAC] * cb[HAC];
    double limH2S = 1000.0 * FARADAY * p->km[H2S] * cb[H2S], limO2 = 4000.0 * FARADAY * p->km[O2] * cb[O2];
    double limH2CO3 = h2co3_reaction_limit(p, cb[CO2]);
#define SERIES(act, lim) ((lim) > 0 && (act) > 0 ? 1.0 / (1.0 / (act) + 1.0 / (lim)) : ((lim) > 0 ? 0.0 : (act)))
#define CATH(E, iH, iW, iFe)                                                                                        \
    do {                                                                                                            \
        double t_ = fc * pow(10.0, -((E)-ErevH) / bc);                                                              \
        iH = SERIES(t_ * i0H, limH) + SERIES(t_ * i0H2CO3, limH2CO3) + SERIES(t_ * i0HAc, limHAc) +                 \
             SERIES(t_ * i0H2S, limH2S) + limO2;                                                                    \
        iW = t_ * i0H2O;                                                                                            \
        iFe = fa * i0Fe * pow(10.0, ((E)-ErevFe) / ba);                                                             \
    } while (0)
    double lo = -1.6, hi = 0.6, iH, iW, iFe;
    for (int it = 0; it < 200; it++) {
        double m = 0.5 * (lo + hi);
        CATH(m, iH, iW, iFe);
        if (iFe > iH + iW) hi = m; else lo = m;
    }
    double Ecorr = 0.5 * (lo + hi);
    CATH(Ecorr, iH, iW, iFe);
    double icorr = iFe; /* A/m2 */
    double cr = icorr / (2.0 * FARADAY) * K_CR;
    double cHs = surface_h(cH, cb[HCO3], p->km[H] > 0 ? 1.0 / p->km[H] : INFINITY,
                           p->km[HCO3] > 0 ? 1.0 / p->km[HCO3] : INFINITY, icorr / FARADAY / 1000.0);
    pthread_mutex_lock(&g_lock);
    E.cr = cr;
    E.surfPh = -log10(cHs);
    E.tMin = e->durationH * 60.0;
    pthread_mutex_unlock(&g_lock);
    trace(e, "steady state Ecorr %g V, icorr %g A/m2, rate %g mm/y", Ecorr, icorr, cr);
    if (!e->genOutput) return;
    char path[MAXPATH];
    join_path(path, e->dir, "Polarization output.output");
    FILE *f = fopen(path, "w");
    if (!f) {
        trace(e, "cannot write the polarization file", 0.0, 0.0, 0.0);
        return;
    }
    /* rows: proton-donor/O2 reduction, H2O reduction, Fe dissolution (kA/m2; cathodic negative),
     * potential (V); the reader takes magnitudes and scales them by 1000 to A/m2 */
    for (double E0 = Ecorr - 0.6; E0 <= Ecorr + 0.3 + 1e-9; E0 += 0.005) {
        CATH(E0, iH, iW, iFe);
        fprintf(f, "%.9g %.9g %.9g %.9g\n", -iH / 1000.0, -iW / 1000.0, iFe / 1000.0, E0);
    }
    fclose(f);
#undef CATH
#undef SERIES
}

/* ---------------------------------------------------------------- transient run */

static void transient(Engine *e, const Props *p, const double *cb) {
    /* grid: geometric from the steel surface to twice the H+ diffusion layer */
    double dl = p->km[H] > 0 ? p->D[H] / p->km[H] : (e->diam > 0 ? e->diam / 2.0 : 1e-3);
    double X = 2.0 * dl, x[NY], r = 1.2;
    for (int j = 0; j < NY; j++) x[j] = X * (pow(r, j) - 1.0) / (pow(r, NY - 1) - 1.0);
    double cell = X / (NY - 1); /* the film's cell next to the steel */
    double tEnd = e->durationH * 60.0; /* minutes */
    double dt = e->steady ? tEnd : tEnd / 2000.0, dtMax = e->steady ? tEnd : tEnd / 100.0;
    int fields = e->outputMode == 5 || e->outputMode == 6 || e->outputMode == 8
                     ? e->outputMode
                     : (cb[H2S] > 0 ? 8 : 6);
    Out o = {NULL, e->sep};
    if (e->genOutput) {
        char path[MAXPATH];
        const char *name = e->outName[0] ? e->outName : NULL;
        char def[MAXPATH + 16];
        if (!name) {
            snprintf(def, sizeof def, "%s.output", e->caseName[0] ? e->caseName : "corrsim");
            name = def;
        }
        join_path(path, e->dir, name);
        o.f = fopen(path, "w");
        if (!o.f) trace(e, "cannot write the output file", 0.0, 0.0, 0.0);
    }
    if (o.f) {
        fputs("#Species Names\n", o.f);
        for (int k = 0; k < e->nOut; k++) fprintf(o.f, "%s%s", k ? o.sep : "", SPEC_NAME[e->outIdx[k]]);
        fputs("\n\n#Layers\n", o.f);
        out_row(&o, x, NY);
        fputc('\n', o.f);
        fflush(o.f);
    }
    double t = 0, porC = 1, porS = 1, solid = 0, pen = 0;
    int step = 0, interval = e->interval > 0 ? e->interval : 1;
    Step s;
    do {
        pthread_mutex_lock(&g_lock);
        while (E.pause && !E.stop) pthread_cond_wait(&g_cond, &g_lock);
        int stop = E.stop;
        pthread_mutex_unlock(&g_lock);
        if (stop) break;
        double tNext = tEnd - t <= dt * (1.0 + 1e-9) ? tEnd : t + dt, h = tNext - t, hs = h * 60.0;
        rates(e, p, cb, porC, porS, solid, &s);
        if (!e->steady) {
            /* film porosity: filled by precipitation, relaxed towards 1 as the steel recedes */
            double b = M_FE / RHO_FE * s.flux / cell;
            double aC = M_FECO3 / RHO_FECO3 * s.prC * 1000.0 / cell, aS = M_FES / RHO_FES * s.prS * 1000.0 / cell;
            if (b > 0) {
                porC = (1.0 - aC / b) + (porC - (1.0 - aC / b)) * exp(-b * hs);
                porS = (1.0 - aS / b) + (porS - (1.0 - aS / b)) * exp(-b * hs);
            } else {
                porC -= aC * hs;
                porS -= aS * hs;
            }
            porC = fmin(1.0, fmax(1e-3, porC));
            porS = fmin(1.0, fmax(1e-3, porS));
            solid += (M_FECO3 / RHO_FECO3 * s.prC + M_FES / RHO_FES * s.prS) * 1000.0 * hs;
            pen += M_FE / RHO_FE * s.flux * hs;
        }
        t = tNext;
        step++;
        pthread_mutex_lock(&g_lock);
        E.tMin = t;
        E.cr = s.cr;
        E.surfPh = -log10(s.cHs);
        E.porC = porC;
        E.porS = porS;
        E.prC = s.prC;
        E.prS = s.prS;
        E.penetration = pen;
        for (int j = 0; j < NY; j++) E.porArr[j] = solid > 0 && x[j] <= solid ? porC * porS : 1.0;
        pthread_mutex_unlock(&g_lock);
        if (o.f && (step % interval == 0 || t >= tEnd)) write_loop(&o, e, p, x, cb, &s, step, t, h, fields);
        trace(e, "t %g min, rate %g mm/y, porosity %g", t, s.cr, porC * porS);
        dt = fmin(dt * 1.05, dtMax);
    } while (t < tEnd);
    if (o.f) fclose(o.f);
}

/* ---------------------------------------------------------------- exported entry points */

EXPORT void initData_F(void) {
    pthread_mutex_lock(&g_lock);
    reset_locked();
    pthread_mutex_unlock(&g_lock);
}

EXPORT int32_t getCorrSimMajorRelease_F(void) { return 1; }
EXPORT int32_t getCorrSimMinorRelease_F(void) { return 0; }

EXPORT void setCaseDirAndName_F(const char *s, int32_t len) {
    (void)len;
    char buf[MAXPATH];
    copy_str(buf, sizeof buf, s);
    pthread_mutex_lock(&g_lock);
    ensure_locked();
    char *comma = strrchr(buf, ','); /* "folder,caseName" */
    if (comma) {
        *comma = 0;
        snprintf(E.caseName, MAXPATH, "%s", comma + 1);
    }
    snprintf(E.dir, MAXPATH, "%s", buf);
    pthread_mutex_unlock(&g_lock);
}

EXPORT void setOutputFileName_F(const char *s, int32_t len) {
    (void)len;
    pthread_mutex_lock(&g_lock);
    ensure_locked();
    copy_str(E.outName, MAXPATH, s);
    pthread_mutex_unlock(&g_lock);
}

EXPORT void setListSeparator_F(const char *s, int32_t len) {
    (void)len;
    pthread_mutex_lock(&g_lock);
    ensure_locked();
    snprintf(E.sep, sizeof E.sep, "%s", s && s[0] ? s : ","); /* a blank is a valid separator */
    pthread_mutex_unlock(&g_lock);
}

#define SETTER_BEGIN     \
    pthread_mutex_lock(&g_lock); \
    ensure_locked();
#define SETTER_END pthread_mutex_unlock(&g_lock);

EXPORT void setIntervalOfOutput_F(int32_t *n) { SETTER_BEGIN E.interval = *n; SETTER_END }
EXPORT void setOutputMode_F(int32_t *m) { SETTER_BEGIN E.outputMode = *m; SETTER_END }
EXPORT void setTraceLevel_F(int32_t *l) { SETTER_BEGIN E.traceLevel = *l; SETTER_END }
EXPORT void setTraceUnit_F(int32_t *u) { SETTER_BEGIN E.traceUnit = *u; SETTER_END }
/* Nonzero: write the output files (the default); zero: compute only. */
EXPORT void isGenOutputFile_F(int32_t *g) { SETTER_BEGIN E.genOutput = *g != 0; SETTER_END }
EXPORT void setCorrosionType_F(int32_t *t) { SETTER_BEGIN E.corrType = *t; SETTER_END }

EXPORT void setCorrosionCaseData_F(int32_t *type, double *temp, double *pres, double *ph, int32_t *nSteel) {
    SETTER_BEGIN
    E.corrType = *type;
    E.tempC = *temp;
    E.pressure = *pres;
    E.pH = *ph;
    E.nSteel = *nSteel;
    SETTER_END
}

EXPORT void setTLCData_F(double *condRate, int32_t *regime, double *radius) {
    SETTER_BEGIN
    E.condRate = *condRate;
    E.condRegime = *regime;
    E.dropRadius = *radius;
    SETTER_END
}

EXPORT void setFlowModelData_F(double *diam, double *pCO2, double *pH2S, double *pHAc, double *rho, double *mu, double *vel,
                               double *film, double *tau, int32_t *flowType) {
    SETTER_BEGIN
    E.diam = *diam;
    E.pCO2 = *pCO2;
    E.pH2S = *pH2S;
    E.pHAc = *pHAc;
    E.rhoW = *rho;
    E.muW = *mu;
    E.velocity = *vel;
    E.filmHeight = *film;
    E.tauW = *tau;
    E.flowType = *flowType;
    SETTER_END
}

/* idx is in WATER_SPECS_LIST order: entry k (1-based) marks the k-th column of the compact arrays
 * (concentrations, charges, diffusion coefficients, activity coefficients), 0 = left out. */
static void composition(int32_t *n, int32_t *idx, double *conc, int32_t *charges, double *diff, int32_t *aggr) {
    SETTER_BEGIN
    memset(E.present, 0, sizeof E.present);
    int found = 0;
    for (int i = 0; i < NSPEC && found < *n; i++) {
        int k = idx[i];
        if (k < 1 || k > *n) continue;
        found++;
        E.present[i] = 1;
        E.conc[i] = conc[k - 1];
        E.charge[i] = charges[k - 1];
        E.diff[i] = diff[k - 1];
    }
    E.aggression = *aggr;
    SETTER_END
}

EXPORT void setCompositionData_F(int32_t *n, int32_t *idx, double *conc, int32_t *nRx, int32_t *charges, double *diff,
                                 int32_t *stoi, double *rxRates, double *actCoefs, int32_t *aggr) {
    (void)nRx, (void)stoi, (void)rxRates, (void)actCoefs;
    composition(n, idx, conc, charges, diff, aggr);
}

/* The legacy library's nine-argument form (no activity coefficients). */
EXPORT void setCompositionDataLegacy_F(int32_t *n, int32_t *idx, double *conc, int32_t *nRx, int32_t *charges,
                                       double *diff, int32_t *stoi, double *rxRates, int32_t *aggr) {
    (void)nRx, (void)stoi, (void)rxRates;
    composition(n, idx, conc, charges, diff, aggr);
}

EXPORT void setO2TransportProps_F(double *re, double *sh, double *sc) {
    SETTER_BEGIN
    E.reO2 = *re;
    E.shO2 = *sh;
    E.scO2 = *sc;
    SETTER_END
}

EXPORT void setSimulationData_F(double *duration, int32_t *isSteadyState) {
    SETTER_BEGIN
    E.durationH = *duration;
    E.steady = *isSteadyState != 0;
    E.stop = E.pause = 0;
    SETTER_END
}

/* The species (names separated by commas) whose concentration and flux profiles are written. */
EXPORT void setOutputOptions_F(int32_t *num, const char *opts, int32_t len) {
    (void)len;
    char buf[MAXPATH];
    copy_str(buf, sizeof buf, opts);
    SETTER_BEGIN
    E.nOut = 0;
    int limit = *num > 0 ? *num : NSPEC;
    for (char *save = NULL, *tok = strtok_r(buf, ",;", &save); tok && E.nOut < limit; tok = strtok_r(NULL, ",;", &save)) {
        while (*tok == ' ') tok++;
        size_t l = strlen(tok);
        while (l > 0 && tok[l - 1] == ' ') tok[--l] = 0;
        for (int i = 0; i < NSPEC; i++)
            if (!strcmp(tok, SPEC_NAME[i])) E.outIdx[E.nOut++] = i;
    }
    SETTER_END
}

EXPORT void setInhibitionData_F(int32_t *mode, double *conc, double *ssc, double *kad, double *delta, double *dGa,
                                double *dGc, int32_t *steel, int32_t *isotherm) {
    SETTER_BEGIN
    E.inhSet = 1;
    E.inhMode = *mode;
    E.inhConc = *conc;
    E.ssc = *ssc;
    E.kad = *kad;
    E.delta = *delta;
    E.dGa = *dGa;
    E.dGc = *dGc;
    E.steelType = *steel;
    E.isotherm = *isotherm;
    SETTER_END
}

#define GETTER(name, expr) \
    EXPORT void name(double *v) { SETTER_BEGIN *v = (expr); SETTER_END }
GETTER(getSimulationTime_F, E.tMin / 60.0)
GETTER(getCorrosionRate_F, E.cr)
GETTER(getSurfacePh_F, E.surfPh)
GETTER(getPorosityFeCO3_F, E.porC)
GETTER(getPorosityFeS_F, E.porS)
GETTER(getPorosity_F, E.porC * E.porS)
GETTER(getPrecipitationRateFeCO3_F, E.prC)
GETTER(getPrecipitationRateFeS_F, E.prS)
GETTER(getSurfaceDistance_F, E.penetration)

/* Fills NY (21) porosity values, steel surface first: pass the first element of such an array. */
EXPORT void getPorosityArray_F(double *por) {
    SETTER_BEGIN
    memcpy(por, E.porArr, sizeof E.porArr);
    SETTER_END
}

/* Blocks until the run ends or is stopped; pause/continue/stop come from other threads. */
EXPORT void runSimulation_F(void) {
    pthread_mutex_lock(&g_run);
    pthread_mutex_lock(&g_lock);
    ensure_locked();
    Engine e = E; /* inputs of this run */
    if (e.nOut == 0) {
        e.outIdx[0] = H;
        e.outIdx[1] = FE2;
        e.nOut = 2;
    }
    E.tMin = 0;
    E.penetration = 0;
    E.porC = E.porS = 1.0;
    E.prC = E.prS = 0;
    pthread_mutex_unlock(&g_lock);
    Props p;
    double cb[NSPEC];
    props(&e, &p);
    bulk(&e, &p, cb);
    locale_t cloc = newlocale(LC_ALL_MASK, "C", (locale_t)0), old = uselocale(cloc); /* en-US numbers */
    if (e.inhSet && e.inhMode == 1) steady_state(&e, &p, cb);
    else transient(&e, &p, cb);
    uselocale(old);
    freelocale(cloc);
    pthread_mutex_lock(&g_lock);
    E.stop = E.pause = 0;
    pthread_mutex_unlock(&g_lock);
    pthread_mutex_unlock(&g_run);
}

EXPORT void pauseSimu_F(void) {
    pthread_mutex_lock(&g_lock);
    E.pause = 1;
    pthread_mutex_unlock(&g_lock);
}

EXPORT void continueSimu_F(void) {
    pthread_mutex_lock(&g_lock);
    E.pause = 0;
    pthread_cond_broadcast(&g_cond);
    pthread_mutex_unlock(&g_lock);
}

EXPORT void stopSimu_F(void) {
    pthread_mutex_lock(&g_lock);
    E.stop = 1;
    pthread_cond_broadcast(&g_cond);
    pthread_mutex_unlock(&g_lock);
}
