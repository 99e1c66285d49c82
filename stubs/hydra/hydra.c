/*
 * Stand-in for the native sync engine and log library behind the plug-in's NativeMethods
 * (002_PluralEyesVegas9) and the FCP XML object model (003, stubs/MGDFCPOM); built as
 * libhydra.so beside the assembly that loads it. Not the real engine: it syncs the rendered WAV
 * files by plain cross-correlation. Backslashes in paths count as separators, as on Windows.
 *
 * Logging: InitLogging opens (creates/truncates) the log, LogString appends, CloseLogging closes.
 * The trial check DaysLeft answers -2 (expired) with its message; only a test's own call to
 * HydraTestSetDaysLeft sets another answer.
 *
 * Hydra2Main reads the request, a line per field: "VEGAS", "smel", output folder, project NTSC
 * flag, timebase; per event: id, audio-only flag, render path, media path, NTSC flag, timebase,
 * range start and length, timeline start and end (frames), track index, event index, marker
 * count and three lines per marker. Each render is mixed to mono at 8 kHz; a pair whose
 * normalised cross-correlation peak reaches 0.3 (0.2 with "try really hard") joins one group.
 * Results: number of groups (by earliest timeline start); per group the number of events; per
 * event: id, media path (spare line), track index, event index, offset in milliseconds of its
 * render's start from the group's earliest, drift in seconds (how much longer it lasts in the
 * earliest event's clock than by its own length). Events of one group on one track whose ranges
 * would overlap, or (with "chronological") change their timeline order, leave the group unsynced.
 * Returns 0 done, 1 error (text in lastError), 2 no clips, 3 cancelled (the progress callback
 * answered nonzero), 4 overlaps and 5 chronology (both with valid results).
 *
 * CorrectDrift writes the source WAV stretched by the drift (16-bit, linear interpolation) to the
 * target: 0 corrected, 1 no change needed, 2 too large (over a tenth), 3 error (in lastError).
 */
#include <complex.h>
#include <math.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define RATE 8000                   /* analysis rate, Hz */
#define ERRSIZE 1024                /* lastError and DaysLeft buffers */
#define RESULTSIZE (10 * 1024 * 1024)
#define DSEARCH 100                 /* drift search, analysis samples each way */
#define TRIAL_DAYS 30               /* days left reported in trial state */

typedef int (*HydraProgress)(float fraction, const int *stage);

static const double PI = 3.14159265358979323846;
static FILE *g_log;
static int g_daysLeft = -2;
static int g_chronological, g_levelaudio, g_usemarkers, g_tryreallyhard, g_multiprocessing;

typedef struct { float *s; long n; int ch, rate; } Wav;          /* interleaved, -1..1 */
typedef struct {
    const char *id, *render, *media;
    long tl, track, evt, na, pos;   /* timeline start (frames); pos: render start in analysis samples */
    long r0, r1;                    /* the range used, in analysis samples from the render start */
    float *a;                       /* mono analysis signal */
    int comp;
} Ev;

static void fixpath(char *dst, const char *src, size_t size)
{
    size_t i;
    for (i = 0; src[i] && i + 1 < size; i++)
        dst[i] = (src[i] == '\\') ? '/' : src[i];
    dst[i] = 0;
}

static FILE *openpath(const char *path, const char *mode)
{
    char p[4096];
    fixpath(p, path, sizeof p);
    return fopen(p, mode);
}

/* Appends (after truncating), so that the engine's own lines (Hydra2Main) interleave. */
int InitLogging(const char *path)
{
    if (g_log)
        fclose(g_log);
    g_log = path ? openpath(path, "w") : NULL;
    if (g_log)
        g_log = freopen(NULL, "a", g_log);
    return g_log ? 0 : 1;
}

void LogString(const char *msg)
{
    if (g_log && msg) {
        fputs(msg, g_log);
        fflush(g_log);
    }
}

void CloseLogging(void)
{
    if (g_log)
        fclose(g_log);
    g_log = NULL;
}

int DaysLeft(char *message)
{
    if (g_daysLeft == -2)
        snprintf(message, ERRSIZE, "Your trial period has expired.\nPlease buy a licence to continue.");
    else if (g_daysLeft == -1)
        snprintf(message, ERRSIZE, "You are using a trial version: %d days left in your trial.", TRIAL_DAYS);
    else
        message[0] = 0;
    return g_daysLeft;
}

/*
 * TEST-ONLY. Sets the answer of DaysLeft: -2 expired (the default), -1 in trial, >= 0 licensed.
 * Only a test's own call (through its own DllImport) sets it; the plug-in never calls it, and the
 * answer lives in this process only.
 */
void HydraTestSetDaysLeft(int answer)
{
    g_daysLeft = answer;
}

void SetHydraGlobals(int chronological, int levelaudio, int usemarkers, int tryreallyhard, int always1,
                     int multiprocessing, int multiprocessing2)
{
    (void)always1;
    g_chronological = (chronological == 1);
    g_levelaudio = (levelaudio == 1);
    g_usemarkers = (usemarkers == 1);
    g_tryreallyhard = (tryreallyhard == 1);
    g_multiprocessing = (multiprocessing == 1) || (multiprocessing2 == 1);
}

static unsigned long le(const unsigned char *b, int n)
{
    unsigned long v = 0;
    while (n--)
        v = (v << 8) | b[n];
    return v;
}

static void put(unsigned char *b, unsigned long v, int n)
{
    while (n--) {
        *b++ = (unsigned char)(v & 0xff);
        v >>= 8;
    }
}

static int wav_read(const char *path, Wav *w, char *err)
{
    FILE *f = openpath(path, "rb");
    unsigned char h[12], ck[8], fmt[16];
    int format = 0, bits = 0;
    if (!f) {
        snprintf(err, ERRSIZE, "Could not open %s", path);
        return 1;
    }
    w->ch = 0;
    if (fread(h, 1, 12, f) != 12 || memcmp(h, "RIFF", 4) || memcmp(h + 8, "WAVE", 4))
        goto bad;
    while (fread(ck, 1, 8, f) == 8) {
        long len = (long)le(ck + 4, 4);
        if (!memcmp(ck, "fmt ", 4) && len >= 16) {
            if (fread(fmt, 1, 16, f) != 16)
                goto bad;
            format = (int)le(fmt, 2);
            w->ch = (int)le(fmt + 2, 2);
            w->rate = (int)le(fmt + 4, 4);
            bits = (int)le(fmt + 14, 2);
            fseek(f, len - 16 + (len & 1), SEEK_CUR);
        } else if (!memcmp(ck, "data", 4)) {
            long pos = ftell(f), i, bps = bits / 8;
            unsigned char *raw;
            if ((format != 1 && format != 0xFFFE) || w->ch < 1 || w->rate < 1 || bits % 8 || bps < 1 || bps > 4)
                goto bad;
            fseek(f, 0, SEEK_END);
            if (len > ftell(f) - pos)
                len = ftell(f) - pos;
            fseek(f, pos, SEEK_SET);
            w->n = len / (bps * w->ch);
            raw = malloc(len + 1);
            w->s = malloc(sizeof(float) * (w->n * w->ch + 1));
            if (!raw || !w->s || fread(raw, 1, len, f) != (size_t)len) {
                free(raw);
                free(w->s);
                goto bad;
            }
            for (i = 0; i < w->n * w->ch; i++) {
                long v = (long)le(raw + i * bps, (int)bps);
                if (bps == 1)
                    v -= 128;
                else if (v >= 1L << (bits - 1))
                    v -= 1L << bits;
                w->s[i] = (float)v / (float)(1L << (bits - 1));
            }
            free(raw);
            fclose(f);
            return 0;
        } else {
            fseek(f, len + (len & 1), SEEK_CUR);
        }
    }
bad:
    fclose(f);
    snprintf(err, ERRSIZE, "Not a PCM WAV file: %s", path);
    return 1;
}

/* Mono mix at RATE (box average), without its mean. */
static float *analysis(const Wav *w, long *n)
{
    double step = (double)w->rate / RATE, mean = 0;
    long m = (long)(w->n / step), i, j;
    int c;
    float *a = calloc(m + 1, sizeof *a);
    for (j = 0; a && j < m; j++) {
        long i0 = (long)(j * step), i1 = (long)((j + 1) * step);
        double s = 0;
        if (i1 <= i0)
            i1 = i0 + 1;
        if (i1 > w->n)
            i1 = w->n;
        for (i = i0; i < i1; i++)
            for (c = 0; c < w->ch; c++)
                s += w->s[i * w->ch + c];
        a[j] = (float)(s / ((i1 - i0) * w->ch));
        mean += a[j];
    }
    for (j = 0; a && j < m; j++)
        a[j] -= (float)(mean / m);
    *n = m;
    return a;
}

static void fft(double complex *x, long n, int inverse)
{
    long i, j, k, len;
    for (i = 1, j = 0; i < n; i++) {
        long bit = n >> 1;
        for (; j & bit; bit >>= 1)
            j ^= bit;
        j ^= bit;
        if (i < j) {
            double complex t = x[i];
            x[i] = x[j];
            x[j] = t;
        }
    }
    for (len = 2; len <= n; len <<= 1) {
        double complex wl = cexp((inverse ? 2 : -2) * PI * I / len);
        for (i = 0; i < n; i += len) {
            double complex w = 1;
            for (k = 0; k < len / 2; k++) {
                double complex u = x[i + k], v = x[i + k + len / 2] * w;
                x[i + k] = u + v;
                x[i + k + len / 2] = u - v;
                w *= wl;
            }
        }
    }
}

/* Lag L (analysis samples) that best fits b[t] = a[t + L]; returns the normalised peak, -1 on no memory. */
static double xcorr(const float *a, long na, const float *b, long nb, long *lag)
{
    long n = 1, i, L, minov = na < nb ? na : nb;
    double complex *A, *B;
    double *pa, *pb, best = 0;
    while (n < na + nb)
        n <<= 1;
    if (minov > RATE)
        minov = RATE;                       /* at least a second of overlap */
    A = calloc(n, sizeof *A);
    B = calloc(n, sizeof *B);
    pa = calloc(na + 1, sizeof *pa);
    pb = calloc(nb + 1, sizeof *pb);
    *lag = 0;
    for (i = 0; A && B && pa && pb && i < (na > nb ? na : nb); i++) {
        if (i < na)
            A[i] = a[i], pa[i + 1] = pa[i] + (double)a[i] * a[i];
        if (i < nb)
            B[i] = b[i], pb[i + 1] = pb[i] + (double)b[i] * b[i];
    }
    if (!A || !B || !pa || !pb)
        best = -1;
    else {
        fft(A, n, 0);
        fft(B, n, 0);
        for (i = 0; i < n; i++)
            A[i] *= conj(B[i]);
        fft(A, n, 1);
        for (L = -(nb - 1); L < na; L++) {  /* normalised by the energy of the overlapping parts */
            long lo = L > 0 ? L : 0, hi = (L + nb < na) ? L + nb : na;
            double e = (pa[hi] - pa[lo]) * (pb[hi - L] - pb[lo - L]), c = creal(A[L < 0 ? L + n : L]) / n;
            if (hi - lo >= minov && e > 1e-12 && c / sqrt(e) > best)
                best = c / sqrt(e), *lag = L;
        }
    }
    free(A);
    free(B);
    free(pa);
    free(pb);
    return best;
}

/* Lag near g that fits best in the window [s, s + w) of x; *c: its normalised correlation. */
static long local_lag(const Ev *x, const Ev *y, long g, long s, long w, double *c)
{
    long d, t, best = g;
    double ex = 0;
    *c = -1;
    for (t = s; t < s + w; t++)
        ex += (double)x->a[t] * x->a[t];
    for (d = g - DSEARCH; d <= g + DSEARCH; d++) {
        double v = 0, ey = 0;
        for (t = s; t < s + w; t++)
            if (t - d >= 0 && t - d < y->na) {
                v += (double)x->a[t] * y->a[t - d];
                ey += (double)y->a[t - d] * y->a[t - d];
            }
        if (ex * ey > 1e-12 && v / sqrt(ex * ey) > *c) {
            *c = v / sqrt(ex * ey);
            best = d;
        }
    }
    return best;
}

/* Seconds that y lasts longer in x's clock than by its own length, from the lags at both ends
   of their overlap (y starts at x's sample g); 0 when either end doesn't match. */
static double drift(const Ev *x, const Ev *y, long g, double thr)
{
    long lo = g > 0 ? g : 0, hi = (g + y->na < x->na) ? g + y->na : x->na, w = (hi - lo) / 4, s1, s2, l1, l2;
    double c1, c2;
    if (w > 2 * RATE)
        w = 2 * RATE;
    if (w < RATE / 2)
        return 0;
    s1 = lo + DSEARCH;
    s2 = hi - DSEARCH - w;
    l1 = local_lag(x, y, g, s1, w, &c1);
    l2 = local_lag(x, y, g, s2, w, &c2);
    if (c1 < thr || c2 < thr || labs(l2 - l1) < 2)
        return 0;
    return (double)(l2 - l1) / (s2 - s1) * y->na / RATE;
}

static void hlog(FILE *f, const char *fmt, ...)
{
    va_list ap;
    if (!f)
        return;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fflush(f);
}

static int out(char *buf, size_t *used, const char *fmt, ...)
{
    va_list ap;
    int k;
    va_start(ap, fmt);
    k = vsnprintf(buf + *used, RESULTSIZE - *used, fmt, ap);
    va_end(ap);
    if (k < 0 || (size_t)k >= RESULTSIZE - *used)
        return 1;
    *used += (size_t)k;
    return 0;
}

#define FAIL(code, ...) do { snprintf(lastError, ERRSIZE, __VA_ARGS__); rc = code; goto done; } while (0)
#define PROGRESS(fraction, st) do { stage = st; if (progress && progress(fraction, &stage)) { rc = 3; goto done; } } while (0)

int Hydra2Main(const char *request, char *results, const char *logPath, HydraProgress progress, void *user, char *lastError)
{
    char *req = malloc(strlen(request) + 1), **line = malloc(sizeof(char *) * (strlen(request) + 2)), *p;
    long nlines = 0, cur = 5, i, j, k, n = 0, ng = 0, *order = NULL, *lag = NULL;
    Ev *ev = NULL;
    double *peak = NULL, fps, thr = g_tryreallyhard ? 0.2 : 0.3;
    int rc = 0, stage;
    size_t used = 0;
    FILE *lf = logPath ? openpath(logPath, "a") : NULL;
    (void)user;
    results[0] = lastError[0] = 0;
    hlog(lf, "Hydra2 (stand-in): start; chronological %d, level audio %d, markers %d, try hard %d, multiprocessing %d\n",
         g_chronological, g_levelaudio, g_usemarkers, g_tryreallyhard, g_multiprocessing);
    if (!req || !line)
        FAIL(1, "Out of memory");
    strcpy(req, request);
    for (p = req; *p; p++) {                    /* split into lines, then count the events */
        line[nlines++] = p;
        if (!(p = strchr(p, '\n')))
            break;
        *p = 0;
        if (p > line[nlines - 1] && p[-1] == '\r')
            p[-1] = 0;
    }
    for (k = 5; k + 13 <= nlines && atol(line[k + 12]) >= 0; k += 13 + 3 * atol(line[k + 12]))
        n++;
    if (nlines < 5 || k != nlines)
        FAIL(1, "Malformed sync request (%ld lines)", nlines);
    hlog(lf, "Hydra2: %ld clips\n", n);
    if (n == 0) {
        rc = 2;
        goto done;
    }
    ev = calloc(n, sizeof *ev);
    peak = calloc(n * n, sizeof *peak);
    lag = calloc(n * n, sizeof *lag);
    order = calloc(n, sizeof *order);
    if (!ev || !peak || !lag || !order)
        FAIL(1, "Out of memory");

    for (i = 0; i < n; i++, cur += 13 + 3 * atol(line[cur + 12])) {     /* read each render */
        Wav w;
        ev[i] = (Ev){ line[cur], line[cur + 2], line[cur + 3], atol(line[cur + 8]), atol(line[cur + 10]),
                      atol(line[cur + 11]), 0, 0, 0, 0, NULL, (int)i };
        if (wav_read(ev[i].render, &w, lastError)) {
            rc = 1;
            goto done;
        }
        ev[i].a = analysis(&w, &ev[i].na);
        free(w.s);
        if (!ev[i].a)
            FAIL(1, "Out of memory");
        fps = atol(line[cur + 5]) * (strcmp(line[cur + 4], "TRUE") ? 1.0 : 1000.0 / 1001.0);
        ev[i].r0 = fps > 0 ? lround(atol(line[cur + 6]) * RATE / fps) : 0;
        ev[i].r1 = (fps > 0 && atol(line[cur + 7]) > 0) ? ev[i].r0 + lround(atol(line[cur + 7]) * RATE / fps) : ev[i].na;
        hlog(lf, "Hydra2: clip %ld: %s (%.2f s)\n", i, ev[i].render, (double)ev[i].na / RATE);
        PROGRESS(0.2f * (i + 1) / n, 1);
    }
    for (i = 0; g_levelaudio && i < n; i++) {   /* level: each to unit RMS */
        double e = 0;
        for (k = 0; k < ev[i].na; k++)
            e += (double)ev[i].a[k] * ev[i].a[k];
        for (k = 0; e > 0 && k < ev[i].na; k++)
            ev[i].a[k] = (float)(ev[i].a[k] / sqrt(e / ev[i].na));
        PROGRESS(0.2f + 0.1f * (i + 1) / n, 2);
    }
    for (i = 0, k = 0; i < n; i++) {           /* correlate each pair */
        for (j = i + 1; j < n; j++, k++) {
            peak[i * n + j] = peak[j * n + i] = xcorr(ev[i].a, ev[i].na, ev[j].a, ev[j].na, &lag[i * n + j]);
            if (peak[i * n + j] < 0)
                FAIL(1, "Out of memory");
            lag[j * n + i] = -lag[i * n + j];
            hlog(lf, "Hydra2: clips %ld and %ld: peak %.3f at %.3f ms\n", i, j, peak[i * n + j], lag[i * n + j] * 1000.0 / RATE);
            PROGRESS(0.3f + 0.7f * (k + 1) / (n * (n - 1) / 2), 1);
        }
    }

    for (;;) {              /* join matching pairs, the best first; pos: render start in its group */
        long bi = -1, bj = -1, shift;
        for (i = 0; i < n; i++)
            for (j = 0; j < n; j++)
                if (ev[i].comp != ev[j].comp && peak[i * n + j] >= thr && (bi < 0 || peak[i * n + j] > peak[bi * n + bj]))
                    bi = i, bj = j;
        if (bi < 0)
            break;
        shift = ev[bi].pos + lag[bi * n + bj] - ev[bj].pos;
        for (k = 0, j = ev[bj].comp; k < n; k++)
            if (ev[k].comp == j) {
                ev[k].comp = ev[bi].comp;
                ev[k].pos += shift;
            }
    }
    for (i = 0; i < n; i++) {   /* one group, one track: overlapping or out of timeline order go unsynced */
        for (j = 0; j < n; j++) {
            int overlap = ev[i].pos + ev[i].r0 < ev[j].pos + ev[j].r1 && ev[j].pos + ev[j].r0 < ev[i].pos + ev[i].r1;
            if (i == j || ev[i].comp != ev[j].comp || ev[i].track != ev[j].track || (!overlap &&
                !(g_chronological && (ev[i].tl < ev[j].tl) != (ev[i].pos + ev[i].r0 < ev[j].pos + ev[j].r0))))
                continue;
            k = (ev[i].tl > ev[j].tl || (ev[i].tl == ev[j].tl && i > j)) ? i : j;
            ev[k].comp = (int)(n + k);
            rc = (rc == 5 || !overlap) ? 5 : 4;
            hlog(lf, "Hydra2: clip %ld left unsynced (%s)\n", k, overlap ? "overlap" : "chronology");
            i = -1;         /* look again from the start */
            break;
        }
    }

    for (i = 0; i < n; i++) {   /* tl: the group's earliest timeline start; then sort by it, group, pos */
        order[i] = i;
        for (j = 0; j < n; j++)
            if (ev[j].comp == ev[i].comp && ev[j].tl < ev[i].tl)
                ev[i].tl = ev[j].tl;
    }
    for (i = 1; i < n; i++)
        for (j = i; j > 0; j--) {
            const Ev *x = &ev[order[j - 1]], *y = &ev[order[j]];
            if (x->tl < y->tl || (x->tl == y->tl && (x->comp < y->comp || (x->comp == y->comp && x->pos <= y->pos))))
                break;
            k = order[j], order[j] = order[j - 1], order[j - 1] = k;
        }
    for (i = 0; i < n; i++)
        ng += (i == 0 || ev[order[i]].comp != ev[order[i - 1]].comp);
    if (out(results, &used, "%ld\n", ng))
        FAIL(1, "Sync results too large");
    for (i = 0, j = 0; i < n; i++) {
        const Ev *e = &ev[order[i]], *e0;
        long m, us, dus;
        double d;
        if (i == 0 || e->comp != ev[order[i - 1]].comp) {   /* a group starts: its size */
            for (j = i, m = 0; m + i < n && ev[order[i + m]].comp == e->comp; m++)
                ;
            if (out(results, &used, "%ld\n", m))
                FAIL(1, "Sync results too large");
        }
        e0 = &ev[order[j]];
        us = (e->pos - e0->pos) * (1000000L / RATE);
        d = e != e0 ? drift(e0, e, e->pos - e0->pos, thr) : 0;
        dus = lround(fabs(d) * 1e6);
        if (out(results, &used, "%s\n%s\n%ld\n%ld\n%ld.%03ld\n%s%ld.%06ld\n", e->id, e->media, e->track, e->evt,
                us / 1000, us % 1000, d < 0 ? "-" : "", dus / 1000000, dus % 1000000))
            FAIL(1, "Sync results too large");
        hlog(lf, "Hydra2: clip %ld at %.3f ms from clip %ld, drift %.6f s\n", order[i], us / 1000.0, order[j], d);
    }
    hlog(lf, "Hydra2: %ld groups\n", ng);
    PROGRESS(1.0f, 3);

done:
    if (rc == 1 || rc == 3)
        results[0] = 0;
    hlog(lf, "Hydra2: finish, result %d%s%s\n", rc, lastError[0] ? ": " : "", lastError);
    if (lf)
        fclose(lf);
    for (i = 0; ev && i < n; i++)
        free(ev[i].a);
    free(ev);
    free(peak);
    free(lag);
    free(order);
    free(line);
    free(req);
    return rc;
}

int CorrectDrift(const char *source, const char *target, double driftSeconds, char *lastError)
{
    Wav w;
    FILE *f = NULL;
    long m, j, data;
    int c, rc;
    unsigned char h[44] = { 0 };
    lastError[0] = 0;
    if (wav_read(source, &w, lastError))
        return 3;
    m = lround(w.n + driftSeconds * w.rate);
    rc = (m == w.n) ? 1 : (fabs(driftSeconds) * w.rate > w.n / 10.0 || m < 2) ? 2 : 0;
    if (rc == 0 && !(f = openpath(target, "wb"))) {
        snprintf(lastError, ERRSIZE, "Could not write %s", target);
        rc = 3;
    }
    if (rc) {
        free(w.s);
        return rc;
    }
    data = m * w.ch * 2;
    memcpy(h, "RIFF", 4);
    memcpy(h + 8, "WAVEfmt ", 8);
    memcpy(h + 36, "data", 4);
    put(h + 4, (unsigned long)data + 36, 4);
    put(h + 16, 16, 4);                                     /* fmt size */
    put(h + 20, 1, 2);                                      /* PCM */
    put(h + 22, (unsigned long)w.ch, 2);
    put(h + 24, (unsigned long)w.rate, 4);
    put(h + 28, (unsigned long)w.rate * w.ch * 2, 4);
    put(h + 32, (unsigned long)w.ch * 2, 2);
    put(h + 34, 16, 2);
    put(h + 40, (unsigned long)data, 4);
    fwrite(h, 1, 44, f);
    for (j = 0; j < m; j++) {
        double x = (double)j * (w.n - 1) / (m - 1), fr;
        long i = (long)x;
        fr = x - i;
        for (c = 0; c < w.ch; c++) {
            double v = w.s[i * w.ch + c] * (1 - fr) + (i + 1 < w.n ? w.s[(i + 1) * w.ch + c] * fr : 0);
            long s = lround(v * 32767);
            s = s > 32767 ? 32767 : s < -32768 ? -32768 : s;
            fputc((int)(s & 0xff), f);
            fputc((int)((s >> 8) & 0xff), f);
        }
    }
    c = ferror(f);
    if (fclose(f) || c) {
        snprintf(lastError, ERRSIZE, "Could not write %s", target);
        c = 1;
    }
    free(w.s);
    return c ? 3 : 0;
}
