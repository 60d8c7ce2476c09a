/*
 * sDSPv1.c: a stand-in for the native DSP library sDSPv1.dll, which the project does not have.
 * It is written from its callers (the DllImport declarations in mDSP.vb and the code that calls
 * them) and holds only the functions the VB code calls.
 *
 * Conventions: spectra are interleaved re,im; the forward FFT is unscaled and the inverse scales
 * by 1/N; phase is in radians; dB is 20*log10|x| with |x| floored at 1e-15 (-300 dB).
 * Every function is reentrant (no static scratch). FFTs go to FFTW; plan creation and
 * destruction are not thread-safe there, so they are serialised by one mutex.
 *
 * Build: gcc -shared -fPIC -O2 -o libsDSPv1.dll.so sDSPv1.c -lfftw3 -lm -lpthread
 */
#include <math.h>
#include <string.h>
#include <pthread.h>
#include <fftw3.h>

#define PI 3.14159265358979323846
#define DB_FLOOR 1e-15      /* |x| floor of every dB value: -300 dB */
#define LOG_F_DC (-3.0)     /* FreqLog of f <= 0, as if f were 1 mHz */
#define BELL_FS 48000.0     /* fdBellMagndB works at 48 kHz, like ComputeBellCoef */
#define FIR_TAPER 0.1       /* fdAeqFirCut: tapered fraction of each side of the taps */

/* ---------------------------------------------------------------- helpers */

static pthread_mutex_t plan_lock = PTHREAD_MUTEX_INITIALIZER;

static void *zalloc(size_t bytes)
{
    void *p = fftw_malloc(bytes ? bytes : 1);
    if (p) memset(p, 0, bytes);
    return p;
}
#define NEW(type, n) ((type *)zalloc(sizeof(type) * (size_t)(n)))

/* Executes a plan made under plan_lock, then destroys it under the same lock. */
static void run_plan(fftw_plan p)
{
    fftw_execute(p);
    pthread_mutex_lock(&plan_lock);
    fftw_destroy_plan(p);
    pthread_mutex_unlock(&plan_lock);
}

/* In-place complex DFT, unscaled; sign FFTW_FORWARD is e^-j, FFTW_BACKWARD e^+j. */
static void dft(fftw_complex *z, int n, int sign)
{
    fftw_plan p;
    pthread_mutex_lock(&plan_lock);
    p = fftw_plan_dft_1d(n, z, z, sign, FFTW_ESTIMATE);
    pthread_mutex_unlock(&plan_lock);
    run_plan(p);
}

/* n reals -> bins 0..n/2, unscaled; x is preserved. */
static void dft_r2c(double *x, fftw_complex *z, int n)
{
    fftw_plan p;
    pthread_mutex_lock(&plan_lock);
    p = fftw_plan_dft_r2c_1d(n, x, z, FFTW_ESTIMATE);
    pthread_mutex_unlock(&plan_lock);
    run_plan(p);
}

/* Bins 0..n/2 -> n reals, unscaled; Im of DC and Nyquist is ignored; z is destroyed. */
static void dft_c2r(fftw_complex *z, double *x, int n)
{
    fftw_plan p;
    z[0][1] = 0.0;
    if (n % 2 == 0) z[n / 2][1] = 0.0;
    pthread_mutex_lock(&plan_lock);
    p = fftw_plan_dft_c2r_1d(n, z, x, FFTW_ESTIMATE);
    pthread_mutex_unlock(&plan_lock);
    run_plan(p);
}

static double to_db(double x)
{
    x = fabs(x);
    return 20.0 * log10(x > DB_FLOOR ? x : DB_FLOOR);
}

/* Wraps to (-pi, pi]. */
static double wrap_pi(double x)
{
    return x - 2.0 * PI * ceil((x - PI) / (2.0 * PI));
}

/* Standard 2*pi unwrap with y[0] = x[0]; x may be y. */
static void unwrap(const double *x, double *y, int n)
{
    double prev, corr = 0.0;
    int i;
    if (n <= 0) return;
    prev = y[0] = x[0];
    for (i = 1; i < n; i++) {
        double cur = x[i], d = cur - prev;
        if (fabs(d) > PI) corr += wrap_pi(d) - d;
        prev = cur;
        y[i] = cur + corr;
    }
}

/* Complex spectrum bin from magnitude in dB and phase in radians. */
static void polar_db(fftw_complex z, double mdB, double ph)
{
    double m = pow(10.0, mdB / 20.0);
    z[0] = m * cos(ph);
    z[1] = m * sin(ph);
}

/* --- Peaking bell: the formulas of ComputeBellCoef, ComputeBellMagn and InterpolateBellQ
 *     (mUtils.vb), with k = pi/Fs. The denominator is 1 + a1 z^-1 + a2 z^-2. */

typedef struct { double b0, b1, b2, a1, a2; } biquad;

static double bell_q(double Q, double GdB)
{
    double g = fabs(GdB), x = g - 3.0, poly = 1.9799 - 0.19327634 * x;
    x *= g - 6.0;  poly += 0.01610636 * x;
    x *= g - 9.0;  poly -= 0.00052378412 * x;
    x *= g - 12.0; poly -= 0.000032736507 * x;
    return Q * (poly > 1.9799 ? 1.9799 : poly);
}

/* A cut is the inverse of the boost of the same size. Fc is kept just below Nyquist, where
 * tan(k*Fc) diverges (the bell is 0 dB at Nyquist anyway). */
static biquad bell_coef(double Fc, double GdB, double Q, double Fs)
{
    biquad c;
    double t, a, vq, v, num, den, inv;
    if (Fc > 0.499 * Fs) Fc = 0.499 * Fs;
    t = tan(PI / Fs * Fc);
    a = 1.0 + t * t;
    vq = t / bell_q(Q, GdB);
    v = pow(10.0, 0.05 * fabs(GdB));
    num = GdB < 0 ? 1.0 : v;
    den = GdB < 0 ? v : 1.0;
    inv = 1.0 / (a + vq * den);
    c.a1 = 2.0 * (a - 2.0) * inv;
    c.a2 = (a - vq * den) * inv;
    c.b0 = (a + vq * num) * inv;
    c.b1 = c.a1;
    c.b2 = (a - vq * num) * inv;
    return c;
}

/* Bell gain in dB at s2 = sin^2(pi f / Fs). */
static double bell_db(const biquad *c, double s2)
{
    double bs = c->b0 + c->b1 + c->b2, as = 1.0 + c->a1 + c->a2;
    double n = 0.25 * bs * bs - s2 * (4.0 * c->b0 * c->b2 * (1.0 - s2) + c->b1 * (c->b0 + c->b2));
    double d = 0.25 * as * as - s2 * (4.0 * c->a2 * (1.0 - s2) + c->a1 * (1.0 + c->a2));
    return 10.0 * log10(n / d);
}

/* Q index -> Q and gain index -> dB. */
static double q_of_index(int q) { return 0.5 * pow(2.0, q / 12.0); }
static double db_of_index(int g) { return 0.5 * (g - 30); }

/* ---------------------------------------------------------------- init and FFTs */

void sDspInit(const unsigned int *X)
{
    (void)X; /* the key is not checked */
}

void cFFT(const double *X, int xLen, double *T, double *Y, int N, int doInverse)
{
    fftw_complex *z;
    int i;
    (void)T;
    if (N <= 0 || !(z = NEW(fftw_complex, N))) return;
    if (xLen > 0) memcpy(z, X, sizeof(fftw_complex) * (size_t)(xLen < N ? xLen : N));
    dft(z, N, doInverse ? FFTW_BACKWARD : FFTW_FORWARD);
    for (i = 0; i < 2 * N; i++) Y[i] = ((double *)z)[i] * (doInverse ? 1.0 / N : 1.0);
    fftw_free(z);
}

void rFFT(const double *X, int xLen, double *Y, int N, int doHalf)
{
    int M = N / 2 + 1, k;
    double *x;
    fftw_complex *z;
    if (N <= 0) return;
    x = NEW(double, N);
    z = NEW(fftw_complex, M);
    if (x && z) {
        if (xLen > 0) memcpy(x, X, sizeof(double) * (size_t)(xLen < N ? xLen : N));
        dft_r2c(x, z, N);
        memcpy(Y, z, sizeof(fftw_complex) * (size_t)M);
        for (k = M; !doHalf && k < N; k++) {
            Y[2 * k] = z[N - k][0];
            Y[2 * k + 1] = -z[N - k][1];
        }
    }
    fftw_free(x);
    fftw_free(z);
}

void rIFFT(const double *X, double *T, double *Y, int N)
{
    int M = N / 2 + 1, i;
    fftw_complex *z;
    (void)T;
    if (N <= 0 || !(z = NEW(fftw_complex, M))) return;
    memcpy(z, X, sizeof(fftw_complex) * (size_t)M);
    dft_c2r(z, Y, N);
    for (i = 0; i < N; i++) Y[i] /= N;
    fftw_free(z);
}

/* Power per bin, 1.0 (0 dB) for a full-scale sine when X carries a window summing to 1. */
void rPSD(const double *X, double *T, double *Y, double *Ydb, int N)
{
    int M = N / 2 + 1, k;
    double *x;
    fftw_complex *z;
    (void)T;
    if (N <= 0) return;
    x = NEW(double, N);
    z = NEW(fftw_complex, M);
    if (x && z) {
        memcpy(x, X, sizeof(double) * (size_t)N);
        dft_r2c(x, z, N);
        for (k = 0; k < M; k++) {
            double c = (k == 0 || 2 * k == N) ? 1.0 : 2.0;
            double p = c * c * (z[k][0] * z[k][0] + z[k][1] * z[k][1]);
            Y[k] = p;
            Ydb[k] = 10.0 * log10(p > 1e-20 ? p : 1e-20);
        }
    }
    fftw_free(x);
    fftw_free(z);
}

/* ---------------------------------------------------------------- elementwise */

void fdMagn(const double *X, double *Y, int N)
{
    int k;
    for (k = 0; k < N; k++) Y[k] = hypot(X[2 * k], X[2 * k + 1]);
}

void fdMagndB(const double *X, double *Y, int N)
{
    int k;
    for (k = 0; k < N; k++) Y[k] = to_db(hypot(X[2 * k], X[2 * k + 1]));
}

void fdMagnToMagndB(const double *X, double *Y, int N)
{
    int k;
    for (k = 0; k < N; k++) Y[k] = to_db(X[k]);
}

void fdMagndBToMagn(const double *X, double *Y, int N)
{
    int k;
    for (k = 0; k < N; k++) Y[k] = pow(10.0, X[k] / 20.0);
}

void fdPhase(const double *X, double *Y, int N)
{
    int k;
    for (k = 0; k < N; k++) {
        double p = atan2(X[2 * k + 1], X[2 * k]);
        Y[k] = p <= -PI ? PI : p;
    }
}

void fdUnwrapPhase(const double *X, double *Y, int N)
{
    unwrap(X, Y, N);
}

void fdWrapPhase(const double *X, double *Y, int N)
{
    int k;
    for (k = 0; k < N; k++) Y[k] = wrap_pi(X[k]);
}

/* G = -1000 dP / (2 pi dF): central differences inside, one-sided at the ends. */
void fdGroupDelayMs(const double *F, const double *P, double *G, int N)
{
    int k;
    for (k = 0; k < N; k++) {
        int a = k > 0 ? k - 1 : 0, b = k < N - 1 ? k + 1 : N - 1;
        double df = F[b] - F[a];
        G[k] = df != 0.0 ? -1000.0 * (P[b] - P[a]) / (2.0 * PI * df) : 0.0;
    }
}

void LinTodB(const double *X, double *Y, int N)
{
    int i;
    for (i = 0; i < N; i++) Y[i] = to_db(X[i]);
}

void FreqLog(const double *X, double *Y, int N)
{
    int i;
    for (i = 0; i < N; i++) Y[i] = X[i] > 0.0 ? log10(X[i]) : LOG_F_DC;
}

/* Y[N/2] = X[0]: time zero moves to the middle. */
void FFTShift(const double *X, double *Y, int N)
{
    int i;
    for (i = 0; i < N; i++) Y[i] = X[(i + N - N / 2) % N];
}

/* In place on NL + NR + 1 samples, peak at NL; Taper is the tapered fraction of each side. */
void TukeyWin(double *X, int NL, int NR, double Taper)
{
    int len = NL + NR + 1, i;
    double nt;
    if (len <= 0 || !(Taper > 0.0)) return;
    if (Taper > 1.0) Taper = 1.0;
    if (NL > 0) {
        nt = Taper * NL;
        for (i = 0; i < nt && i < len; i++) X[i] *= 0.5 * (1.0 - cos(PI * i / nt));
    }
    if (NR > 0) {
        nt = Taper * NR;
        for (i = 0; i < nt && i < len; i++) X[len - 1 - i] *= 0.5 * (1.0 - cos(PI * i / nt));
    }
}

int FindPeakIdx(const double *X, int N)
{
    int i, p = 0;
    for (i = 1; i < N; i++)
        if (fabs(X[i]) > fabs(X[p])) p = i;
    return p;
}

int NextNumPowerOfTwo(int X)
{
    int p = 1;
    while (p < X && p < (1 << 30)) p <<= 1;
    return p;
}

/* Echo density (Abel-Huang): in a wLenMs window sliding in 1 ms steps from the peak, the share
 * of samples above the window's rms, over the Gaussian share erfc(1/sqrt 2). Returns the first
 * time it reaches 1, or else the time of its maximum. */
int MixingTimeMs(const double *X, int wLenMs, int Fs, int N)
{
    double ref = erfc(1.0 / sqrt(2.0)), bestEta = -1.0;
    int p, W, m, best = 0;
    if (N <= 0 || wLenMs <= 0 || Fs <= 0) return 0;
    p = FindPeakIdx(X, N);
    W = (int)((double)wLenMs * Fs / 1000.0);
    if (W < 1) W = 1;
    for (m = 0;; m++) {
        long c = p + lround((double)m * Fs / 1000.0), a = c - W / 2, b = a + W, i, cnt = 0;
        double e = 0.0, sigma, eta;
        if (c >= N) break;
        if (a < 0) a = 0;
        if (b > N) b = N;
        for (i = a; i < b; i++) e += X[i] * X[i];
        sigma = sqrt(e / (b - a));
        for (i = a; i < b; i++) cnt += fabs(X[i]) > sigma;
        eta = cnt / ((b - a) * ref);
        if (eta >= 1.0) return m;
        if (eta > bestEta) { bestEta = eta; best = m; }
    }
    return best;
}

/* ---------------------------------------------------------------- measurement and target */

/* Non-uniform (Hz, dB, degrees) table -> yLen time samples, time zero at index 0. */
void fdInterpolateMeasure(const double *xF, const double *xMdB, const double *xPdeg, int xLen,
                          double *Y, int yLen, int Fs)
{
    int M = yLen / 2 + 1, j = 0, k, i;
    double *ph;
    fftw_complex *z;
    if (xLen <= 0 || yLen <= 0) return;
    ph = NEW(double, xLen);
    z = NEW(fftw_complex, M);
    if (ph && z) {
        for (i = 0; i < xLen; i++) ph[i] = xPdeg[i] * (PI / 180.0);
        unwrap(ph, ph, xLen);
        for (k = 0; k < M; k++) {
            double f = (double)k * Fs / yLen, m, p;
            if (f <= xF[0]) {
                m = xMdB[0]; p = ph[0];
            } else if (f >= xF[xLen - 1]) {
                m = xMdB[xLen - 1]; p = ph[xLen - 1];
            } else {
                double t;
                while (j < xLen - 2 && xF[j + 1] <= f) j++;
                t = xF[j + 1] > xF[j] ? (f - xF[j]) / (xF[j + 1] - xF[j]) : 0.0;
                m = xMdB[j] + t * (xMdB[j + 1] - xMdB[j]);
                p = ph[j] + t * (ph[j + 1] - ph[j]);
            }
            polar_db(z[k], m, p);
        }
        dft_c2r(z, Y, yLen);
        for (i = 0; i < yLen; i++) Y[i] /= yLen;
    }
    fftw_free(ph);
    fftw_free(z);
}

/* Adds Slope (dB/octave) * log2(f/Start) over each [Start, Stop], held beyond Stop. */
void fdSegmentedTarget(const double *xStart, const double *xStop, const double *xSlope, int xLen,
                       const double *yF, double *yMdB, int yLen)
{
    int s, k;
    for (s = 0; s < xLen; s++) {
        double f1 = xStart[s], f2 = xStop[s];
        if (!(f1 > 0.0 && f2 > f1)) continue;
        for (k = 0; k < yLen; k++)
            if (yF[k] >= f1) yMdB[k] += xSlope[s] * log2((yF[k] < f2 ? yF[k] : f2) / f1);
    }
}

void fdBellMagndB(double Fc, double GdB, double Q, const double *F, double *MdB, int N)
{
    biquad c = bell_coef(Fc, GdB, Q, BELL_FS);
    int k;
    for (k = 0; k < N; k++) {
        double s = sin(PI / BELL_FS * F[k]);
        MdB[k] = bell_db(&c, s * s);
    }
}

/* ---------------------------------------------------------------- smoothing */

/* Bin k averages the bins j in [k 2^(-oct/2), k 2^(oct/2)]. The Hann weight
 * 0.5 (1 + cos(a (ln j - ln k))), a = 2 pi / (oct ln 2), splits into
 * 0.5 + 0.5 cos(a ln k) cos(a ln j) + 0.5 sin(a ln k) sin(a ln j), so prefix sums over j give
 * every bin in O(1). All of X is read before Y is written. */
static void smooth(const double *X, double *Y, double oct, int FullBand, double FL, double FH,
                   int Fs, int pStep, int N, int hann)
{
    enum { CNT, SX, SC, SXC, SS, SXS, NS };
    int M = N / 2 + 1, j, k;
    double a = oct > 0.0 ? 2.0 * PI / (oct * log(2.0)) : 0.0, rlo = pow(2.0, -0.5 * oct), rhi = 1.0 / rlo;
    double *P; /* P[NS*j + c]: sum over bins 1..j-1 */
    if (N <= 0 || pStep < 0 || pStep > 8 || !(P = NEW(double, NS * (M + 1)))) return;
    for (j = 1; j < M; j++) {
        double *p = P + NS * j, *q = p + NS, c = cos(a * log(j)), s = sin(a * log(j));
        q[CNT] = p[CNT] + 1.0;
        q[SX] = p[SX] + X[j];
        q[SC] = p[SC] + c;
        q[SXC] = p[SXC] + X[j] * c;
        q[SS] = p[SS] + s;
        q[SXS] = p[SXS] + X[j] * s;
    }
    for (k = pStep; k < M; k += 9) {
        double f = (double)k * Fs / N, r[NS], w, wx;
        int lo, hi, c;
        if (k == 0 || !(oct > 0.0) || (!FullBand && (f < FL || f > FH))) {
            Y[k] = X[k];
            continue;
        }
        lo = (int)ceil(k * rlo - 1e-9);
        hi = (int)floor(k * rhi + 1e-9);
        if (lo < 1) lo = 1;
        if (hi > M - 1) hi = M - 1;
        for (c = 0; c < NS; c++) r[c] = P[NS * (hi + 1) + c] - P[NS * lo + c];
        if (hann) {
            double cb = cos(a * log(k)), sb = sin(a * log(k));
            w = 0.5 * (r[CNT] + cb * r[SC] + sb * r[SS]);
            wx = 0.5 * (r[SX] + cb * r[SXC] + sb * r[SXS]);
        } else {
            w = r[CNT];
            wx = r[SX];
        }
        Y[k] = w > 0.0 ? wx / w : X[k];
    }
    fftw_free(P);
}

void fdpHannSmoothing(const double *X, double *Y, double oct, int FullBand, double FL, double FH,
                      int Fs, int pStep, int N)
{
    smooth(X, Y, oct, FullBand, FL, FH, Fs, pStep, N, 1);
}

void fdpRectSmoothing(const double *X, double *Y, double oct, int FullBand, double FL, double FH,
                      int Fs, int pStep, int N)
{
    smooth(X, Y, oct, FullBand, FL, FH, Fs, pStep, N, 0);
}

/* ---------------------------------------------------------------- correction */

void fdMagnInvWithTarget(const double *xMdB, const double *TdB, const double *PdB, double Reg,
                         double MaxBoostdB, const double *Perc, double *yMdB, int N)
{
    int k;
    for (k = 0; k < N; k++) {
        double r = pow(10.0, (xMdB[k] - TdB[k]) / 20.0), inv = to_db(r / (r * r + Reg));
        if (inv > MaxBoostdB) inv = MaxBoostdB;
        yMdB[k] = Perc[k] * inv + PdB[k];
    }
}

/* Raised-cosine step in log f from 0 at lf = e - h to 1 at e + h. */
static double ramp(double lf, double e, double h)
{
    if (lf >= e + h) return 1.0;
    if (lf <= e - h) return 0.0;
    return 0.5 * (1.0 - cos(PI * (lf - e + h) / (2.0 * h)));
}

/* Mode 0 draws the band curve; mode 1 applies the notch of item (F1, P1, BW1) on top.
 * Frequencies in Hz, BW in octaves (total width), x on the log10 grid. */
void fdAeqCorrUpdateCurve(const double *xLog10F, double F1, double F2, double P1, double P2,
                          double BW1, double BW2, int Mode, double *Y, int N)
{
    double h1 = 0.5 * BW1 * log10(2.0), h2 = 0.5 * BW2 * log10(2.0);
    int k;
    if (h1 < 0.0) h1 = 0.0;
    if (h2 < 0.0) h2 = 0.0;
    for (k = 0; k < N; k++) {
        double lf = xLog10F[k];
        if (Mode == 0) {
            double lo = F1 > 0.0 ? P1 + (1.0 - P1) * ramp(lf, log10(F1), h1) : 1.0;
            double hi = F2 > 0.0 ? 1.0 + (P2 - 1.0) * ramp(lf, log10(F2), h2) : 1.0;
            Y[k] = lo < hi ? lo : hi;
        } else if (Mode == 1 && F1 > 0.0 && h1 > 0.0) {
            double d = lf - log10(F1);
            if (fabs(d) < h1) Y[k] *= 1.0 - (1.0 - P1) * 0.5 * (1.0 + cos(PI * d / h1));
        }
    }
}

void fdPhaseInv(const double *xF, const double *xUPh, const double *xUPhSm, const double *Perc,
                double EndFreq, double MaxFreq, double *yUPh, int N)
{
    int k;
    for (k = 0; k < N; k++) {
        double p = xF[k] <= EndFreq ? xUPh[k] : xF[k] <= MaxFreq ? xUPhSm[k] : 0.0;
        yUPh[k] = -Perc[k] * p;
    }
}

/* ---------------------------------------------------------------- FIR */

/* Minimum-phase spectrum (bins 0..N/2) with magnitude 10^(MdB/20), by the folded real cepstrum. */
static int min_phase(const double *MdB, fftw_complex *z, int N)
{
    int M = N / 2 + 1, k;
    fftw_complex *c = NEW(fftw_complex, N);
    if (!c) return 0;
    for (k = 0; k < N; k++) c[k][0] = MdB[k < M ? k : N - k] * (log(10.0) / 20.0);
    dft(c, N, FFTW_BACKWARD);
    for (k = 0; k < N; k++) {
        c[k][0] /= N;
        c[k][1] = 0.0;
    }
    for (k = 1; 2 * k < N; k++) {
        c[k][0] *= 2.0;
        c[N - k][0] = 0.0;
    }
    dft(c, N, FFTW_FORWARD);
    for (k = 0; k < M; k++) {
        double m = exp(c[k][0]);
        z[k][0] = m * cos(c[k][1]);
        z[k][1] = m * sin(c[k][1]);
    }
    fftw_free(c);
    return 1;
}

/* Latency for the auto modes from the energy of h inside the tap window (times -L .. W-1-L):
 * frac <= 0 maximises it, otherwise the smallest L reaching frac of the total (or the maximum). */
static int auto_latency(const double *h, int N, int W, double frac)
{
    double e = 0.0, total = 0.0, best;
    int L, bestL = 0;
    for (L = 0; L < N; L++) total += h[L] * h[L];
    for (L = 0; L < W; L++) e += h[L] * h[L];
    best = e;
    for (L = 0; L < W; L++) {
        if (L > 0) e += h[N - L] * h[N - L] - h[W - L] * h[W - L];
        if (frac > 0.0 && e >= frac * total) return L;
        if (e > best) { best = e; bestL = L; }
    }
    return bestL;
}

/* Taps from a target (dB, rad) on bins 0..N/2; x and y may be the same arrays. Writes the taps'
 * own response, latency removed, back to yMdB/yPh and returns the latency in samples. */
int fdAeqFirCut(const double *xMdB, const double *xPh, double *Y, double *yMdB, double *yPh,
                int yLen, int Mode, double LatMs, int N)
{
    int M = N / 2 + 1, W = yLen < N ? yLen : N, L = 0, k, n, ok;
    double *h;
    fftw_complex *z;
    if (N <= 0 || yLen <= 0) return 0;
    h = NEW(double, N);
    z = NEW(fftw_complex, M);
    ok = h && z;
    if (ok && Mode == 5) {
        ok = min_phase(xMdB, z, N);
    } else if (ok) {
        for (k = 0; k < M; k++) polar_db(z[k], xMdB[k], Mode == 4 ? 0.0 : xPh[k]);
    }
    if (ok) {
        dft_c2r(z, h, N);
        for (n = 0; n < N; n++) h[n] /= N;
        switch (Mode) {
        case 1: L = auto_latency(h, N, W, 0.0); break;
        case 2: L = auto_latency(h, N, W, 0.99); break;
        case 3: L = auto_latency(h, N, W, 0.999); break;
        case 4: L = W / 2; break;
        case 5: L = 0; break;
        default: /* user latency in ms at 48 kHz */
            L = LatMs > 0.0 ? (int)lround(LatMs * 48.0 < W - 1 ? LatMs * 48.0 : W - 1) : 0;
        }
        for (n = 0; n < yLen; n++) Y[n] = n < W ? h[(n - L + N) % N] : 0.0;
        if (Mode == 4 && W % 2 == 0) { /* keep the taps symmetric about L: drop the odd first one */
            Y[0] = 0.0;
            TukeyWin(Y + 1, L - 1, W - 1 - L, FIR_TAPER);
        } else {
            TukeyWin(Y, L, W - 1 - L, FIR_TAPER);
        }

        memset(h, 0, sizeof(double) * (size_t)N);
        memcpy(h, Y, sizeof(double) * (size_t)W);
        dft_r2c(h, z, N);
        for (k = 0; k < M; k++) {
            double a = 2.0 * PI * (double)((long long)k * L % N) / N;
            double re = z[k][0] * cos(a) - z[k][1] * sin(a), im = z[k][0] * sin(a) + z[k][1] * cos(a);
            yMdB[k] = to_db(hypot(re, im));
            yPh[k] = atan2(im, re);
        }
    }
    fftw_free(h);
    fftw_free(z);
    return L;
}

/* Y[i] = h[(i - yShift) mod N], h = IFFT_N(10^(MdB/20) e^(j Ph)). */
void fdMagnPhaseToTd(const double *MdB, const double *Ph, double *Y, int yLen, int yShift, int N)
{
    int M = N / 2 + 1, k, i;
    double *h;
    fftw_complex *z;
    if (N <= 0) return;
    h = NEW(double, N);
    z = NEW(fftw_complex, M);
    if (h && z) {
        for (k = 0; k < M; k++) polar_db(z[k], MdB[k], Ph[k]);
        dft_c2r(z, h, N);
        for (i = 0; i < yLen; i++) Y[i] = h[(((long long)i - yShift) % N + N) % N] / N;
    }
    fftw_free(h);
    fftw_free(z);
}

/* ---------------------------------------------------------------- IIR */

/* Over k = 1..maxIdx: *i1 = largest positive T (boost), *i2 = most negative T (cut); a side
 * counts from 0.5 dB. Returns 0 when neither side does. */
int fdAeqIirFindBellFreq(const double *F, const double *T, int *i1, int *i2, int maxIdx)
{
    int k, ip = -1, in = -1;
    (void)F;
    for (k = 1; k <= maxIdx; k++) {
        if (T[k] >= 0.5 && (ip < 0 || T[k] > T[ip])) ip = k;
        if (T[k] <= -0.5 && (in < 0 || T[k] < T[in])) in = k;
    }
    if (ip < 0 && in < 0) return 0;
    *i1 = ip >= 0 ? ip : in;
    *i2 = in >= 0 ? in : ip;
    return 1;
}

/* Best Q index 0..maxQ for a bell at iFreq Hz, gain index iGain; score = sum T^2 - sum (T-B)^2. */
double fdAeqIirFindBellQ(int tIdx, const double *T, const double *S2, int iFreq, int iGain,
                         int *iQ, int maxQ, int Fs, int N)
{
    double best = 0.0;
    int q, k, bestQ = 0;
    (void)tIdx;
    if (N <= 0 || Fs <= 0) return 0.0;
    if (maxQ < 0) maxQ = 0;
    for (q = 0; q <= maxQ; q++) {
        biquad c = bell_coef(iFreq, db_of_index(iGain), q_of_index(q), Fs);
        double s = 0.0;
        for (k = 0; k < N; k++) {
            double b = bell_db(&c, S2[k]);
            s += b * (2.0 * T[k] - b);
        }
        if (q == 0 || s > best) { best = s; bestQ = q; }
    }
    *iQ = bestQ;
    return best;
}

/* T -= bell dB; UPh += bell phase, from C4 = {cos w, cos 2w, sin w, sin 2w} per point. */
void fdAeqIirApplyBell(double *T, const double *S2, const double *C4, int iFreq, int iGain,
                       int iQ, double *UPh, int Fs, int N)
{
    biquad c;
    int k;
    if (N <= 0 || Fs <= 0) return;
    c = bell_coef(iFreq, db_of_index(iGain), q_of_index(iQ), Fs);
    for (k = 0; k < N; k++) {
        const double *e = C4 + 4 * k;
        double nr = c.b0 + c.b1 * e[0] + c.b2 * e[1], ni = -(c.b1 * e[2] + c.b2 * e[3]);
        double dr = 1.0 + c.a1 * e[0] + c.a2 * e[1], di = -(c.a1 * e[2] + c.a2 * e[3]);
        T[k] -= bell_db(&c, S2[k]);
        UPh[k] += atan2(ni * dr - nr * di, nr * dr + ni * di);
    }
}

/* X through the cascade of nFilt bells (direct form II, zero initial state), in place. */
void tdIirBellFiltering(const int *F, const int *G, const int *Qi, int nFilt, double *X, int xLen, int Fs)
{
    int f, i;
    if (xLen <= 0 || Fs <= 0) return;
    for (f = 0; f < nFilt; f++) {
        biquad c = bell_coef(F[f], db_of_index(G[f]), q_of_index(Qi[f]), Fs);
        double s1 = 0.0, s2 = 0.0;
        for (i = 0; i < xLen; i++) {
            double w = X[i] - c.a1 * s1 - c.a2 * s2;
            X[i] = c.b0 * w + c.b1 * s1 + c.b2 * s2;
            s2 = s1;
            s1 = w;
        }
    }
}

/* ---------------------------------------------------------------- plotting */

/* Pixel columns x = -2 .. xWidth+1, each keeping its lowest and highest y and their samples. */
typedef struct { int n, ylo, yhi, ilo, ihi; } column;

static int to_px(double v)
{
    v = floor(v + 0.5);
    return v < -1e9 ? -1000000000 : v > 1e9 ? 1000000000 : (int)v;
}

static void col_add(column *col, int nc, double x, double y, int i)
{
    column *c;
    int yi;
    x = floor(x + 0.5);
    if (!(x >= -2.0 && x <= nc - 3.0) || isnan(y)) return;
    c = col + (int)x + 2;
    yi = to_px(y);
    if (c->n == 0 || yi < c->ylo) { c->ylo = yi; c->ilo = i; }
    if (c->n == 0 || yi > c->yhi) { c->yhi = yi; c->ihi = i; }
    c->n++;
}

/* At most 2 points per column, in increasing x; within a column in sample order. */
static int col_emit(const column *col, int nc, int *xp, int *yp)
{
    int j, n = 0;
    for (j = 0; j < nc; j++) {
        const column *c = col + j;
        if (c->n == 0) continue;
        xp[n] = j - 2;
        yp[n++] = c->ilo <= c->ihi ? c->ylo : c->yhi;
        if (c->ylo != c->yhi) {
            xp[n] = j - 2;
            yp[n++] = c->ilo <= c->ihi ? c->yhi : c->ylo;
        }
    }
    return n;
}

/* Sample i at t = xOffsetMs + i FsInvMs; x = round((t - xStartMs) xScale),
 * y = round(yCenter - (Y + yOffset) yScale). Returns the point count <= 2 (xWidth + 4). */
int ComputeTrackPlotXY(float FsInvMs, float xScale, float xStartMs, float xOffsetMs, int xWidth,
                       const float *Y, int yLen, float yScale, float yCenter, float yOffset,
                       int *xPoints, int *yPoints)
{
    int nc = xWidth + 4, i, n;
    column *col;
    if (yLen <= 0 || nc <= 0 || !(col = NEW(column, nc))) return 0;
    for (i = 0; i < yLen; i++)
        col_add(col, nc, ((double)xOffsetMs + (double)i * FsInvMs - xStartMs) * xScale,
                yCenter - ((double)Y[i] + yOffset) * yScale, i);
    n = col_emit(col, nc, xPoints, yPoints);
    fftw_free(col);
    return n;
}

/* ScaleMode 0: x = round((X + xOffsetMs - xStartMs) xScale); 1: x = round(log10(X / xStartMs)
 * xScale), skipping X <= 0. Every PlotType is drawn as a decimated polyline. */
int ComputePlotXY(int PlotType, int ScaleMode, const double *X, double xScale, double xStartMs,
                  double xOffsetMs, int xWidth, const double *Y, int yLen, double yScale,
                  double yCenter, double yOffset, int *xPoints, int *yPoints)
{
    int nc = xWidth + 4, i, n;
    column *col;
    (void)PlotType;
    if (yLen <= 0 || nc <= 0 || (ScaleMode == 1 && !(xStartMs > 0.0))) return 0;
    if (!(col = NEW(column, nc))) return 0;
    for (i = 0; i < yLen; i++) {
        double y = yCenter - (Y[i] + yOffset) * yScale;
        if (ScaleMode != 1)
            col_add(col, nc, (X[i] + xOffsetMs - xStartMs) * xScale, y, i);
        else if (X[i] > 0.0)
            col_add(col, nc, (log10(X[i]) - log10(xStartMs)) * xScale, y, i);
    }
    n = col_emit(col, nc, xPoints, yPoints);
    fftw_free(col);
    return n;
}
