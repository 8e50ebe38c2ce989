/*
 * Stand-in for TGF_IC.dll, the maker's native (Fortran) statistics library that
 * Norrilia.Common/src/NativeMethods.vb calls through DllImport. Own code written from the
 * callers (MachineAnalyzer, CompactorAnalyzer, PaverAnalyzer, HeatLossCurve, ProjectAnalyzer,
 * CircleFilter, LocationFilter): same entry points and structure layouts, computing what the
 * callers' structures and names ask for. Every routine returns 1 on success and 2 on failure
 * (Norrilia.Common.C FortranReturnValue), filling the FortranEvent on failure; IC_semivariogram returns 3
 * when the lags are computed but no model could be fitted.
 */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))
#define HIST_MAX 200
#define CURVE_POINTS 100
#define YES 1 /* eLORDATIXYesNo */
#define OK 1
#define FAIL 2
#define FIT_FAILED 3

/* Layouts follow the VB/C# StructLayout(Sequential) declarations field by field. */
typedef struct { double X, Y, Value; int PassNo, Padding; } GenericICDataRecord;
typedef struct {
    int AcceptancePerform, AcceptancePassed, Points;
    float Stats[15];
    int HistogramIntervals;
    float HistogramDiv[HIST_MAX], HistogramFreq[HIST_MAX], HistogramFreqCumulative[HIST_MAX];
    float AcceptanceTarget, AcceptancePercentRequired, AcceptancePercentActual;
    float PercentileDiv[2], PercentileFreq[2];
} GenericDataStats;
typedef struct { float x_intercept, x_coeff, x_r2; } LinearRegressionStats;
typedef struct { int Degrees; float Coefficients[10]; float R2; } PolynominalFitStats;
typedef struct {
    int LagCount;
    float LagSeparationDistance, AzimuthAngle, AngleTolerance, HorizontalBandwidth;
    int UseStandardizedSills;
} GamvSettings;
typedef struct { float Range, Variance, VerticalScale, SamplingError; } GamvModelParameters;
typedef struct { int LowerBound, UpperBound; } PassesBinInfo;
typedef struct { int IsExclusion, NumberOfVertices; double X[10000], Y[10000]; } AreaFilter;
typedef struct { float Percentage, AreaCovered, RequiredArea; } CoverageResults;
typedef struct { char Description[256], Source[256]; int Number, Type; } FortranEvent;
_Static_assert(sizeof(GenericICDataRecord) == 32 && sizeof(GenericDataStats) == 2504 && sizeof(AreaFilter) == 160008
               && sizeof(FortranEvent) == 520 && sizeof(PolynominalFitStats) == 48 && sizeof(GamvSettings) == 24,
               "layouts must match the managed declarations");

/* eBasicStats positions in GenericDataStats.Stats */
enum { S_MEAN, S_VAR, S_SD, S_SKEW, S_KURT, S_MIN, S_MAX, S_RANGE, S_CV, S_COUNT,
       S_MEAN_LO, S_MEAN_HI, S_VAR_LO, S_VAR_HI, S_WEIGHTS };

static void clear_event(FortranEvent *e) { if (e) memset(e, 0, sizeof *e); }

static int fail(FortranEvent *e, const char *source, int number, const char *text)
{
    if (e) {
        snprintf(e->Description, sizeof e->Description, "%s", text);
        snprintf(e->Source, sizeof e->Source, "TGF_IC.%s", source);
        e->Number = number;
        e->Type = 1; /* EventLogger.eEventType.Critical */
    }
    return FAIL;
}

static int cmp_double(const void *a, const void *b)
{
    double x = *(const double *)a, y = *(const double *)b;
    return (x > y) - (x < y);
}

/* Even-odd rule; the outline may or may not repeat its first vertex. */
static int in_polygon(int nv, const double *vx, const double *vy, double x, double y)
{
    int inside = 0;
    for (int i = 0, j = nv - 1; i < nv; j = i++)
        if ((vy[i] > y) != (vy[j] > y) && x < (vx[j] - vx[i]) * (y - vy[i]) / (vy[j] - vy[i]) + vx[i])
            inside = !inside;
    return inside;
}

EXPORT int find_points_in_circle(int count, double radius, const double *center, const double *x,
                                 const double *y, int *found, int *indexes, FortranEvent *evt)
{
    clear_event(evt);
    *found = 0;
    if (count < 0 || !(radius >= 0)) return fail(evt, "find_points_in_circle", 1, "Invalid point count or radius.");
    double r2 = radius * radius;
    for (int i = 0; i < count; i++) {
        double dx = x[i] - center[0], dy = y[i] - center[1];
        if (dx * dx + dy * dy <= r2) indexes[(*found)++] = i; /* zero-based, ascending */
    }
    return OK;
}

EXPORT int find_points_in_polygon(int vertices, int count, const double *vx, const double *vy,
                                  const double *x, const double *y, int *found, int *indexes, FortranEvent *evt)
{
    clear_event(evt);
    *found = 0;
    if (vertices < 3 || count < 0) return fail(evt, "find_points_in_polygon", 1, "A polygon needs at least three vertices.");
    for (int i = 0; i < count; i++)
        if (in_polygon(vertices, vx, vy, x[i], y[i])) indexes[(*found)++] = i; /* zero-based, ascending */
    return OK;
}

/* Two-sided 95 % quantiles: Student t by a Cornish-Fisher series, chi-square by Wilson-Hilferty. */
static double t975(double df)
{
    const double z = 1.959963985;
    return z + (z * z * z + z) / (4 * df) + (5 * pow(z, 5) + 16 * z * z * z + 3 * z) / (96 * df * df);
}
static double chi2(double df, double z)
{
    double a = 2.0 / (9.0 * df), q = 1 - a + z * sqrt(a);
    return df * q * q * q;
}

/* Statistics, percentiles, histogram and acceptance of n values (NaN values are left out). */
static void compute_stats(const double *values, int n, int is_pass_counts, GenericDataStats *s)
{
    float pdiv[2] = { s->PercentileDiv[0], s->PercentileDiv[1] };
    int perform = s->AcceptancePerform;
    float target = s->AcceptanceTarget, required = s->AcceptancePercentRequired;
    memset(s, 0, sizeof *s);
    s->PercentileDiv[0] = pdiv[0]; s->PercentileDiv[1] = pdiv[1];
    s->AcceptancePerform = perform; s->AcceptanceTarget = target; s->AcceptancePercentRequired = required;

    double *v = malloc(sizeof(double) * (n > 0 ? n : 1));
    int m = 0;
    for (int i = 0; i < n; i++) if (!isnan(values[i])) v[m++] = values[i];
    s->Points = m;
    if (m == 0) { free(v); return; }
    qsort(v, m, sizeof *v, cmp_double);

    double mean = 0, m2 = 0, m3 = 0, m4 = 0;
    for (int i = 0; i < m; i++) mean += v[i];
    mean /= m;
    for (int i = 0; i < m; i++) {
        double d = v[i] - mean, d2 = d * d;
        m2 += d2; m3 += d2 * d; m4 += d2 * d2;
    }
    double var = m > 1 ? m2 / (m - 1) : 0, sd = sqrt(var), pm2 = m2 / m;
    s->Stats[S_MEAN] = (float)mean;
    s->Stats[S_VAR] = (float)var;
    s->Stats[S_SD] = (float)sd;
    s->Stats[S_SKEW] = pm2 > 0 ? (float)((m3 / m) / pow(pm2, 1.5)) : 0;
    s->Stats[S_KURT] = pm2 > 0 ? (float)((m4 / m) / (pm2 * pm2) - 3) : 0;
    s->Stats[S_MIN] = (float)v[0];
    s->Stats[S_MAX] = (float)v[m - 1];
    s->Stats[S_RANGE] = (float)(v[m - 1] - v[0]);
    s->Stats[S_CV] = mean != 0 ? (float)(sd / mean) : 0; /* a fraction; callers show 100 * CV */
    s->Stats[S_COUNT] = (float)m;
    s->Stats[S_WEIGHTS] = (float)m;
    if (m > 1) {
        double df = m - 1, half = t975(df) * sd / sqrt((double)m);
        s->Stats[S_MEAN_LO] = (float)(mean - half);
        s->Stats[S_MEAN_HI] = (float)(mean + half);
        s->Stats[S_VAR_LO] = (float)(df * var / chi2(df, 1.959963985));
        s->Stats[S_VAR_HI] = (float)(df * var / chi2(df, -1.959963985));
    } else {
        s->Stats[S_MEAN_LO] = s->Stats[S_MEAN_HI] = (float)mean;
    }

    /* PercentileFreq[i] is the value at percentile PercentileDiv[i] (linear interpolation). */
    for (int k = 0; k < 2; k++) {
        double p = pdiv[k] < 0 ? 0 : pdiv[k] > 100 ? 100 : pdiv[k], pos = p / 100.0 * (m - 1);
        int lo = (int)floor(pos), hi = lo + 1 < m ? lo + 1 : lo;
        s->PercentileFreq[k] = (float)(v[lo] + (pos - lo) * (v[hi] - v[lo]));
    }

    /* Histogram in percent: one interval per whole pass count for pass counts, otherwise
       2 * n^(1/3) equal intervals (Rice rule), at most HIST_MAX. HistogramDiv holds the middles. */
    double lo = v[0], hi = v[m - 1], width;
    int bins;
    if (is_pass_counts == YES && hi - lo + 1 <= HIST_MAX) {
        lo = floor(lo); bins = (int)(floor(hi) - lo) + 1; width = 1;
        for (int b = 0; b < bins; b++) s->HistogramDiv[b] = (float)(lo + b);
    } else {
        bins = (int)ceil(2 * cbrt((double)m));
        if (bins > HIST_MAX) bins = HIST_MAX;
        if (bins < 1 || hi <= lo) bins = 1;
        width = hi > lo ? (hi - lo) / bins : 1;
        for (int b = 0; b < bins; b++) s->HistogramDiv[b] = (float)(lo + (b + 0.5) * width);
        if (hi <= lo) s->HistogramDiv[0] = (float)lo;
    }
    s->HistogramIntervals = bins;
    for (int i = 0; i < m; i++) {
        int b = (int)((v[i] - lo) / width);
        if (b >= bins) b = bins - 1;
        if (b < 0) b = 0;
        s->HistogramFreq[b] += 1;
    }
    double cumulative = 0;
    for (int b = 0; b < bins; b++) {
        s->HistogramFreq[b] = (float)(100.0 * s->HistogramFreq[b] / m);
        cumulative += s->HistogramFreq[b];
        s->HistogramFreqCumulative[b] = (float)cumulative;
    }

    /* Acceptance: share of values at or above the target against the required share. */
    if (perform == YES) {
        int at_or_above = 0;
        for (int i = 0; i < m; i++) if (v[i] >= target) at_or_above++;
        s->AcceptancePercentActual = (float)(100.0 * at_or_above / m);
        s->AcceptancePassed = s->AcceptancePercentActual >= required ? YES : 2;
    }
    free(v);
}

/* aiIsDeflection is accepted for the signature; the values are treated alike either way. */
EXPORT int ICdata_stats(int is_pass_counts, int is_deflection, int count, const GenericICDataRecord *data,
                        GenericDataStats *stats, FortranEvent *evt)
{
    (void)is_deflection;
    clear_event(evt);
    if (count < 1) return fail(evt, "ICdata_stats", 1, "No data points.");
    double *v = malloc(sizeof(double) * count);
    for (int i = 0; i < count; i++) v[i] = data[i].Value;
    compute_stats(v, count, is_pass_counts, stats);
    free(v);
    if (stats->Points == 0) return fail(evt, "ICdata_stats", 2, "No valid data values.");
    return OK;
}

/* Least squares through (x_i, y_i) with a line: y = coeff * x + intercept; r2 in percent. */
static void linear_fit(int n, const double *x, const double *y, double *coeff, double *intercept, double *r2)
{
    double mx = 0, my = 0, sxx = 0, sxy = 0, syy = 0;
    for (int i = 0; i < n; i++) { mx += x[i]; my += y[i]; }
    if (n > 0) { mx /= n; my /= n; }
    for (int i = 0; i < n; i++) {
        sxx += (x[i] - mx) * (x[i] - mx); sxy += (x[i] - mx) * (y[i] - my); syy += (y[i] - my) * (y[i] - my);
    }
    *coeff = sxx > 0 ? sxy / sxx : 0;
    *intercept = my - *coeff * mx;
    *r2 = sxx > 0 && syy > 0 ? 100.0 * sxy * sxy / (sxx * syy) : 0;
}

/* Spot-test correlation: the data within the radius of each test point give that test's
   statistics; the means are regressed on the test values (y = data mean, x = test value). */
EXPORT int IC_PointsData_stats(int point_count, int test_count, double radius, const GenericICDataRecord *points,
                               const GenericICDataRecord *tests, GenericDataStats *test_stats,
                               LinearRegressionStats *regression, int *valid_count, int *valid_indexes,
                               double *fitted_values, FortranEvent *evt)
{
    clear_event(evt);
    memset(regression, 0, sizeof *regression);
    *valid_count = 0;
    if (point_count < 0 || test_count < 0 || !(radius > 0))
        return fail(evt, "IC_PointsData_stats", 1, "Invalid point count, test count or radius.");
    double *near = malloc(sizeof(double) * (point_count > 0 ? point_count : 1));
    double *tx = malloc(sizeof(double) * (test_count > 0 ? test_count : 1)), *ty = malloc(sizeof(double) * (test_count > 0 ? test_count : 1));
    double r2 = radius * radius;
    for (int t = 0; t < test_count; t++) {
        int n = 0;
        for (int i = 0; i < point_count; i++) {
            double dx = points[i].X - tests[t].X, dy = points[i].Y - tests[t].Y;
            if (dx * dx + dy * dy <= r2) near[n++] = points[i].Value;
        }
        memset(&test_stats[t], 0, sizeof(GenericDataStats));
        compute_stats(near, n, 2, &test_stats[t]);
        fitted_values[t] = 0;
        if (test_stats[t].Points > 0 && !isnan(tests[t].Value)) {
            tx[*valid_count] = tests[t].Value;
            ty[*valid_count] = test_stats[t].Stats[S_MEAN];
            valid_indexes[(*valid_count)++] = t + 1; /* one-based, as the caller expects */
        }
    }
    double coeff, intercept, rr;
    linear_fit(*valid_count, tx, ty, &coeff, &intercept, &rr);
    regression->x_coeff = (float)coeff;
    regression->x_intercept = (float)intercept;
    regression->x_r2 = (float)rr;
    for (int k = 0; k < *valid_count; k++) {
        int t = valid_indexes[k] - 1;
        fitted_values[t] = coeff * tests[t].Value + intercept;
    }
    free(near); free(tx); free(ty);
    return OK;
}

/* Polynomial least squares of the given degree, fitted around the mean of x for stability.
   a[0..degree] are the coefficients in (x - xm). Returns 0 when the system is singular. */
static int poly_fit(int n, const double *x, const double *y, int degree, double *xm, double *a)
{
    double m[11][12];
    int size = degree + 1;
    *xm = 0;
    for (int i = 0; i < n; i++) *xm += x[i];
    *xm /= n;
    memset(m, 0, sizeof m);
    for (int i = 0; i < n; i++) {
        double u = x[i] - *xm, p[21];
        p[0] = 1;
        for (int k = 1; k <= 2 * degree; k++) p[k] = p[k - 1] * u;
        for (int r = 0; r < size; r++) {
            for (int c = 0; c < size; c++) m[r][c] += p[r + c];
            m[r][size] += p[r] * y[i];
        }
    }
    for (int c = 0; c < size; c++) { /* Gauss-Jordan with partial pivoting */
        int piv = c;
        for (int r = c + 1; r < size; r++) if (fabs(m[r][c]) > fabs(m[piv][c])) piv = r;
        if (fabs(m[piv][c]) < 1e-300) return 0;
        for (int k = 0; k <= size; k++) { double t = m[c][k]; m[c][k] = m[piv][k]; m[piv][k] = t; }
        for (int r = 0; r < size; r++) {
            if (r == c) continue;
            double f = m[r][c] / m[c][c];
            for (int k = c; k <= size; k++) m[r][k] -= f * m[c][k];
        }
    }
    for (int r = 0; r < size; r++) a[r] = m[r][size] / m[r][r];
    return 1;
}

static double poly_eval(int degree, const double *a, double u)
{
    double y = 0;
    for (int k = degree; k >= 0; k--) y = y * u + a[k];
    return y;
}

/* Fits a polynomial of the fixed degree and returns 100 evenly spaced points of the curve
   between the smallest and the largest x. */
EXPORT int call_polycurvefit(int count, int degree, const float *x_in, const float *y_in, float *x_out, float *y_out)
{
    if (degree < 0 || degree > 9 || count < degree + 1) return FAIL;
    double *x = malloc(sizeof(double) * count), *y = malloc(sizeof(double) * count), a[10], xm;
    double lo = INFINITY, hi = -INFINITY;
    int n = 0;
    for (int i = 0; i < count; i++) {
        if (isnan(x_in[i]) || isnan(y_in[i])) continue;
        x[n] = x_in[i]; y[n] = y_in[i];
        if (x[n] < lo) lo = x[n];
        if (x[n] > hi) hi = x[n];
        n++;
    }
    int ok = n >= degree + 1 && poly_fit(n, x, y, degree, &xm, a);
    if (ok)
        for (int k = 0; k < CURVE_POINTS; k++) {
            double xv = lo + (hi - lo) * k / (CURVE_POINTS - 1);
            x_out[k] = (float)xv;
            y_out[k] = (float)poly_eval(degree, a, xv - xm);
        }
    free(x); free(y);
    return ok ? OK : FAIL;
}

/* Compaction curve: mean value per pass for the passes 1..k that each hold at least
   min_points records (k is returned as the actual highest pass), and a polynomial (degree 2,
   less with fewer passes) through those means, sampled at 100 points from pass 1 to pass k. */
EXPORT int IC_compact_curve_b(int highest_pass, int min_points, int count, const GenericICDataRecord *data,
                              int *actual_max_pass, double *pass_means, double *fitted_passes, double *fitted_values,
                              PolynominalFitStats *fit, FortranEvent *evt)
{
    clear_event(evt);
    memset(fit, 0, sizeof *fit);
    *actual_max_pass = 0;
    if (highest_pass < 1 || count < 1) return fail(evt, "IC_compact_curve_b", 1, "No passes to build a compaction curve from.");
    double *sum = calloc(highest_pass + 1, sizeof(double));
    int *n = calloc(highest_pass + 1, sizeof(int));
    for (int i = 0; i < count; i++) {
        int p = data[i].PassNo;
        if (p < 1 || p > highest_pass || isnan(data[i].Value)) continue;
        sum[p] += data[i].Value; n[p]++;
    }
    int k = 0;
    while (k < highest_pass && n[k + 1] > 0 && n[k + 1] >= min_points) k++;
    for (int p = 1; p <= highest_pass; p++) pass_means[p - 1] = n[p] > 0 ? sum[p] / n[p] : NAN;
    free(sum); free(n);
    if (k == 0) {
        char text[128];
        snprintf(text, sizeof text, "Pass 1 has fewer than %d points.", min_points);
        return fail(evt, "IC_compact_curve_b", 2, text);
    }
    int degree = k - 1 < 2 ? k - 1 : 2;
    double xs[1024], a[10] = { 0 }, xm;
    double *x = k <= 1024 ? xs : malloc(sizeof(double) * k);
    for (int p = 0; p < k; p++) x[p] = p + 1;
    if (!poly_fit(k, x, pass_means, degree, &xm, a)) {
        if (x != xs) free(x);
        return fail(evt, "IC_compact_curve_b", 3, "The compaction curve could not be fitted.");
    }
    double ss_res = 0, ss_tot = 0, mean = 0;
    for (int p = 0; p < k; p++) mean += pass_means[p];
    mean /= k;
    for (int p = 0; p < k; p++) {
        double e = pass_means[p] - poly_eval(degree, a, x[p] - xm);
        ss_res += e * e; ss_tot += (pass_means[p] - mean) * (pass_means[p] - mean);
    }
    if (x != xs) free(x);
    for (int i = 0; i < CURVE_POINTS; i++) {
        double pv = 1.0 + (k - 1.0) * i / (CURVE_POINTS - 1);
        fitted_passes[i] = pv;
        fitted_values[i] = poly_eval(degree, a, pv - xm);
    }
    /* Coefficients of y = c0 + c1 x + c2 x^2 ... in the pass number itself. */
    fit->Degrees = degree;
    for (int j = 0; j <= degree; j++) {
        double binom = 1;
        for (int i = j; i >= 0; i--) {
            fit->Coefficients[i] += (float)(a[j] * binom * pow(-xm, j - i));
            binom = binom * i / (j - i + 1);
        }
    }
    fit->R2 = ss_tot > 0 ? (float)(100.0 * (1 - ss_res / ss_tot)) : 100.0f; /* percent, as x_r2 */
    *actual_max_pass = k;
    return OK;
}

/* Experimental semivariogram (gamv style) and a fitted exponential model
   gamma(h) = c0 + c1 * (1 - exp(-3 h / range)): c0 is the nugget (sampling error), c1 the
   vertical scale, c0 + c1 the sill. */
typedef struct { long long key; int index; } CellEntry;
static int cmp_cell(const void *a, const void *b)
{
    const CellEntry *x = a, *y = b;
    return x->key != y->key ? (x->key > y->key) - (x->key < y->key) : x->index - y->index;
}
static int first_in_cell(const CellEntry *cells, int n, long long key)
{
    int lo = 0, hi = n;
    while (lo < hi) { int mid = (lo + hi) / 2; if (cells[mid].key < key) lo = mid + 1; else hi = mid; }
    return lo;
}

#define SVG_MAX_POINTS 20000

EXPORT int IC_semivariogram(int count, const GenericICDataRecord *data, const GamvSettings *settings,
                            double *lag_distances, double *svg_values, double *coefficients,
                            double *fitted_lags, double *fitted_values, GamvModelParameters *model, FortranEvent *evt)
{
    clear_event(evt);
    memset(model, 0, sizeof *model);
    int lags = settings->LagCount + 2;
    double xlag = settings->LagSeparationDistance;
    if (settings->LagCount < 1 || !(xlag > 0)) return fail(evt, "IC_semivariogram", 1, "Invalid lag settings.");

    /* Valid points; beyond SVG_MAX_POINTS an even stride keeps the pair count bounded. */
    int valid = 0;
    for (int i = 0; i < count; i++) if (!isnan(data[i].Value) && !isnan(data[i].X) && !isnan(data[i].Y)) valid++;
    if (valid < 2) return fail(evt, "IC_semivariogram", 2, "Fewer than two data points.");
    int stride = (valid + SVG_MAX_POINTS - 1) / SVG_MAX_POINTS, n = 0, seen = 0;
    double *px = malloc(sizeof(double) * valid), *py = malloc(sizeof(double) * valid), *pv = malloc(sizeof(double) * valid);
    for (int i = 0; i < count; i++) {
        if (isnan(data[i].Value) || isnan(data[i].X) || isnan(data[i].Y)) continue;
        if (seen++ % stride) continue;
        px[n] = data[i].X; py[n] = data[i].Y; pv[n] = data[i].Value; n++;
    }
    double mean = 0, var = 0;
    for (int i = 0; i < n; i++) mean += pv[i];
    mean /= n;
    for (int i = 0; i < n; i++) var += (pv[i] - mean) * (pv[i] - mean);
    var /= n - 1;

    /* Pairs up to the last lag's outer edge, found through a grid of that cell size. */
    double hmax = (settings->LagCount + 1.5) * xlag, minx = INFINITY, miny = INFINITY;
    for (int i = 0; i < n; i++) { if (px[i] < minx) minx = px[i]; if (py[i] < miny) miny = py[i]; }
    const long long span = 1LL << 30;
    CellEntry *cells = malloc(sizeof(CellEntry) * n);
    for (int i = 0; i < n; i++) {
        long long cx = (long long)((px[i] - minx) / hmax), cy = (long long)((py[i] - miny) / hmax);
        cells[i].key = cx * span + cy; cells[i].index = i;
    }
    qsort(cells, n, sizeof *cells, cmp_cell);
    double *pairs = calloc(lags, sizeof(double)), *hsum = calloc(lags, sizeof(double)), *gsum = calloc(lags, sizeof(double));
    double az = settings->AzimuthAngle * M_PI / 180.0, ux = sin(az), uy = cos(az);
    int directional = settings->AngleTolerance < 90.0f;
    double cos_tol = cos(settings->AngleTolerance * M_PI / 180.0);
    for (int s = 0; s < n; s++) {
        int i = cells[s].index;
        long long cx = cells[s].key / span, cy = cells[s].key % span;
        for (long long dx = -1; dx <= 1; dx++)
            for (long long dy = -1; dy <= 1; dy++) {
                if (cx + dx < 0 || cy + dy < 0) continue;
                long long key = (cx + dx) * span + cy + dy;
                for (int t = first_in_cell(cells, n, key); t < n && cells[t].key == key; t++) {
                    int j = cells[t].index;
                    if (j <= i) continue; /* each pair once */
                    double ex = px[j] - px[i], ey = py[j] - py[i], h = sqrt(ex * ex + ey * ey);
                    if (h >= hmax) continue;
                    if (directional && h > 0) {
                        if (fabs(ex * ux + ey * uy) / h < cos_tol) continue;
                        if (fabs(ex * uy - ey * ux) > settings->HorizontalBandwidth) continue;
                    }
                    int lag = (int)floor(h / xlag + 0.5);
                    if (lag >= lags) continue;
                    double d = pv[j] - pv[i];
                    pairs[lag] += 1; hsum[lag] += h; gsum[lag] += 0.5 * d * d;
                }
            }
    }
    free(cells); free(px); free(py); free(pv);
    double scale = settings->UseStandardizedSills == YES && var > 0 ? 1.0 / var : 1.0;
    int filled = 0;
    for (int l = 0; l < lags; l++) {
        lag_distances[l] = pairs[l] > 0 ? hsum[l] / pairs[l] : l * xlag;
        svg_values[l] = pairs[l] > 0 ? scale * gsum[l] / pairs[l] : 0;
        if (pairs[l] > 0) filled++;
    }

    /* Model fit weighted by pair counts; the range is searched, nugget and scale solved. */
    double best = INFINITY, best_a = 0, best_c0 = 0, best_c1 = 0, last = (lags - 1) * xlag;
    for (int step = 0; filled >= 3 && step < 400; step++) {
        double a = 0.25 * xlag + (3.0 * last - 0.25 * xlag) * step / 399.0;
        double sw = 0, sf = 0, sff = 0, sg = 0, sfg = 0;
        for (int l = 0; l < lags; l++) {
            if (pairs[l] <= 0) continue;
            double w = pairs[l], f = 1 - exp(-3 * lag_distances[l] / a), g = svg_values[l];
            sw += w; sf += w * f; sff += w * f * f; sg += w * g; sfg += w * f * g;
        }
        double det = sw * sff - sf * sf, c0, c1;
        if (fabs(det) < 1e-300) continue;
        c0 = (sg * sff - sf * sfg) / det;
        c1 = (sw * sfg - sf * sg) / det;
        if (c0 < 0) { c0 = 0; c1 = sff > 0 ? sfg / sff : 0; }
        if (!(c1 > 0)) continue;
        double sse = 0;
        for (int l = 0; l < lags; l++) {
            if (pairs[l] <= 0) continue;
            double e = svg_values[l] - (c0 + c1 * (1 - exp(-3 * lag_distances[l] / a)));
            sse += pairs[l] * e * e;
        }
        if (sse < best) { best = sse; best_a = a; best_c0 = c0; best_c1 = c1; }
    }
    free(pairs); free(hsum); free(gsum);
    if (!(best < INFINITY)) {
        model->Variance = (float)(var * scale);
        return FIT_FAILED;
    }
    coefficients[0] = best_c0;
    coefficients[1] = best_c1;
    for (int k = 0; k < CURVE_POINTS; k++) {
        double h = last * k / (CURVE_POINTS - 1);
        fitted_lags[k] = h;
        fitted_values[k] = best_c0 + best_c1 * (1 - exp(-3 * h / best_a));
    }
    model->Range = (float)best_a;
    model->Variance = (float)(best_c0 + best_c1);
    model->VerticalScale = (float)best_c1;
    model->SamplingError = (float)best_c0;
    return OK;
}

/* Coverage per pass-count bin. Each record covers a square of the footprint's area
   (MeshSize = height, width; the heading is not known) centred on it; a place takes the highest
   Value (pass count) of the records covering it. The required area is inside the inclusion
   areas and outside the exclusion areas, or, without inclusions, all covered places. Areas are
   sampled on a grid of a quarter footprint (coarser for very large areas). */
#define COV_MAX_SAMPLES 4000000

static void mark_polygon(const AreaFilter *area, unsigned char *flags, unsigned char bit, int nx, int ny,
                         double x0, double y0, double step, double *xs)
{
    int nv = area->NumberOfVertices;
    for (int r = 0; r < ny; r++) {
        double sy = y0 + (r + 0.5) * step;
        int nc = 0;
        for (int i = 0, j = nv - 1; i < nv; j = i++)
            if ((area->Y[i] > sy) != (area->Y[j] > sy))
                xs[nc++] = area->X[i] + (sy - area->Y[i]) * (area->X[j] - area->X[i]) / (area->Y[j] - area->Y[i]);
        qsort(xs, nc, sizeof *xs, cmp_double);
        for (int k = 0; k + 1 < nc; k += 2) {
            int c0 = (int)ceil((xs[k] - x0) / step - 0.5), c1 = (int)ceil((xs[k + 1] - x0) / step - 0.5);
            if (c0 < 0) c0 = 0;
            if (c1 > nx) c1 = nx;
            for (int c = c0; c < c1; c++) flags[(size_t)r * nx + c] |= bit;
        }
    }
}

EXPORT int IC_coverage(const float *mesh, int count, int bin_count, int area_count, const PassesBinInfo *bins,
                       const GenericICDataRecord *data, const AreaFilter *areas, CoverageResults *results,
                       FortranEvent *evt)
{
    clear_event(evt);
    double side = sqrt((double)mesh[0] * mesh[1]);
    if (!(side > 0) || bin_count < 1 || count < 0 || area_count < 0)
        return fail(evt, "IC_coverage", 1, "Invalid footprint, bins or counts.");
    memset(results, 0, sizeof(CoverageResults) * bin_count);
    int inclusions = 0;
    double minx = INFINITY, miny = INFINITY, maxx = -INFINITY, maxy = -INFINITY;
    for (int a = 0; a < area_count; a++) {
        if (areas[a].NumberOfVertices < 3 || areas[a].NumberOfVertices > 10000)
            return fail(evt, "IC_coverage", 2, "An area needs 3 to 10000 vertices.");
        if (areas[a].IsExclusion == YES) continue;
        inclusions++;
        for (int v = 0; v < areas[a].NumberOfVertices; v++) {
            if (areas[a].X[v] < minx) minx = areas[a].X[v];
            if (areas[a].X[v] > maxx) maxx = areas[a].X[v];
            if (areas[a].Y[v] < miny) miny = areas[a].Y[v];
            if (areas[a].Y[v] > maxy) maxy = areas[a].Y[v];
        }
    }
    if (!inclusions)
        for (int i = 0; i < count; i++) {
            if (isnan(data[i].X) || isnan(data[i].Y)) continue;
            if (data[i].X - side / 2 < minx) minx = data[i].X - side / 2;
            if (data[i].X + side / 2 > maxx) maxx = data[i].X + side / 2;
            if (data[i].Y - side / 2 < miny) miny = data[i].Y - side / 2;
            if (data[i].Y + side / 2 > maxy) maxy = data[i].Y + side / 2;
        }
    if (!(maxx > minx) || !(maxy > miny)) return OK; /* nothing to cover: all areas stay 0 */
    double step = side / 4;
    if ((maxx - minx) / step * ((maxy - miny) / step) > COV_MAX_SAMPLES)
        step = sqrt((maxx - minx) * (maxy - miny) / COV_MAX_SAMPLES);
    int nx = (int)ceil((maxx - minx) / step), ny = (int)ceil((maxy - miny) / step);
    size_t cells = (size_t)nx * ny;
    float *best = malloc(sizeof(float) * cells);
    unsigned char *flags = calloc(cells, 1);
    double *xs = malloc(sizeof(double) * 10000);
    for (size_t c = 0; c < cells; c++) best[c] = -INFINITY;
    for (int i = 0; i < count; i++) {
        if (isnan(data[i].X) || isnan(data[i].Y) || isnan(data[i].Value)) continue;
        int c0 = (int)ceil((data[i].X - side / 2 - minx) / step - 0.5), c1 = (int)floor((data[i].X + side / 2 - minx) / step - 0.5);
        int r0 = (int)ceil((data[i].Y - side / 2 - miny) / step - 0.5), r1 = (int)floor((data[i].Y + side / 2 - miny) / step - 0.5);
        if (c0 < 0) c0 = 0;
        if (r0 < 0) r0 = 0;
        if (c1 >= nx) c1 = nx - 1;
        if (r1 >= ny) r1 = ny - 1;
        for (int r = r0; r <= r1; r++)
            for (int c = c0; c <= c1; c++)
                if (data[i].Value > best[(size_t)r * nx + c]) best[(size_t)r * nx + c] = (float)data[i].Value;
    }
    for (int a = 0; a < area_count; a++)
        mark_polygon(&areas[a], flags, areas[a].IsExclusion == YES ? 2 : 1, nx, ny, minx, miny, step, xs);
    double cell_area = step * step, required = 0;
    double *covered = calloc(bin_count, sizeof(double));
    for (size_t c = 0; c < cells; c++) {
        int included = inclusions ? (flags[c] & 1) : best[c] > -INFINITY;
        if (!included || (flags[c] & 2)) continue;
        required += cell_area;
        for (int b = 0; b < bin_count; b++)
            if (best[c] >= bins[b].LowerBound && (bins[b].UpperBound < 0 || best[c] <= bins[b].UpperBound))
                covered[b] += cell_area;
    }
    for (int b = 0; b < bin_count; b++) {
        results[b].RequiredArea = (float)required;
        results[b].AreaCovered = (float)covered[b];
        results[b].Percentage = required > 0 ? (float)(100.0 * covered[b] / required) : 0;
    }
    free(best); free(flags); free(xs); free(covered);
    return OK;
}
