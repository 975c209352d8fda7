/* Stand-in for the camera SDK library (toupcam.dll; the products ship it renamed, see pelvedex.c, quadevik.c,
   starshootg.c): the functions that the managed wrapper stand-ins (stubs/ToupTek, stubs/Toupcam) call, over two
   cameras kept in a small state (not the hardware). TOUPCAM_COUNT (0..2, default 2) says how many are attached.
   Camera "tp-1" is a cooled colour 1024 x 768 (12 bits, hardware bin 2 through its 512 x 384 resolution, TEC,
   fan, heater, ST4), camera "tp-2" an uncooled monochrome 1000 x 750 (8 bits, no hardware bin, ST4).
   In trigger mode a Trigger(1) takes a frame from the resolution, region, digital binning, gain and exposure
   time of that moment; it can be pulled once the exposure time has passed. The scene is a gradient of 2 % to
   20 % of full scale a second across the sensor at unity gain (100), summed over a hardware bin (unless in skip
   mode) and averaged over a digital bin, plus the black level. The region's y counts from the bottom of the sensor, the
   frame's rows from the top. The sensor runs towards the TEC target (TEC on) or 20 C at 1 degree a second.
   Accessories on the same library, found after the cameras (TOUPCAM_FILTERWHEELS and TOUPCAM_AAFS, 0..2 each,
   default 0, say how many): filter wheels "fw-1" (8 slots) and "fw-2" (its slot count not set: 0 until a driver
   puts one), and AAF focusers "aaf-1" (10000 steps, 5 a step for its fine value, 21.5 C) and "aaf-2" (5000 steps,
   no fine value, 18.7 C). A device opened a second time opens, with E_BUSY as its open error code. A wheel turns
   0.3 s a slot, forwards only unless the position asks for either way (0x100: the shorter); its position reads
   -1 while it turns. An AAF runs 2000 steps a second. Guide cameras, found last (TOUPCAM_GUIDERS, 0..2, default 0):
   "va-1" a colour "VA225C" 1280 x 960 and "va-2" a colour "VA662C" 1920 x 1080, both 12 bits with conversion gain
   and ST4, no hardware bin. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define S_OK 0
#define S_FALSE 1
#define E_INVALIDARG ((int)0x80070057)
#define E_NOTIMPL ((int)0x80004001)
#define E_UNEXPECTED ((int)0x8000FFFF)
#define E_BUSY ((int)0x800700AA)
#define E_PENDING ((int)0x8000000A)
#define FOURCC(a, b, c, d) ((uint32_t)(a) | (uint32_t)(b) << 8 | (uint32_t)(c) << 16 | (uint32_t)(d) << 24)

/* The model flags that the drivers test (their values as the drivers' literals give them) */
#define F_MONO 0x10ull
#define F_AGAIN 0x20ull
#define F_ST4 0x200ull
#define F_GETTEMPERATURE 0x400ull
#define F_BITDEPTH12 0x4000ull
#define F_FAN 0x10000ull
#define F_TEC 0x20000ull
#define F_BLACKLEVEL 0x400000ull
#define F_CG 0x4000000ull
#define F_HEAT 0x8000000000ull
#define F_LOW_NOISE 0x10000000000ull
#define F_FILTERWHEEL 0x20000000000ull
#define F_AAF 0x40000000000ull

enum { TRIGGER = 1, BINNING, BITDEPTH, CG, RAW, TEC, TECTARGET, TEC_VOLTAGE, TEC_VOLTAGE_MAX, FAN, HEAT, HEAT_MAX,
       LOW_NOISE, BLACKLEVEL = 0x15 };   /* the black level's id is 0x80000015: its low byte is kept */

typedef struct { uint32_t w, h; } Res;
typedef struct {
    const char *id, *name; uint64_t flag; uint32_t maxspeed, preview, bits, fourcc; float xpix, ypix; Res res[2];
} Model;

static const Model all[] = {
    { "tp-1", "Colour 1024 TEC", F_AGAIN | F_ST4 | F_GETTEMPERATURE | F_BITDEPTH12 | F_FAN | F_TEC | F_BLACKLEVEL | F_CG |
      F_HEAT | F_LOW_NOISE, 2, 2, 12, FOURCC('R', 'G', 'G', 'B'), 3.75f, 3.75f, { { 1024, 768 }, { 512, 384 } } },
    { "tp-2", "Mono 1000", F_MONO | F_AGAIN | F_ST4, 1, 1, 8, 0, 5.2f, 5.2f, { { 1000, 750 } } },
    { "fw-1", "Filter Wheel 8", F_FILTERWHEEL }, { "fw-2", "Filter Wheel", F_FILTERWHEEL },
    { "aaf-1", "AAF", F_AAF }, { "aaf-2", "AAF Lite", F_AAF },
    { "va-1", "VA225C", F_AGAIN | F_ST4 | F_BITDEPTH12 | F_CG, 1, 1, 12, FOURCC('R', 'G', 'G', 'B'), 3.75f, 3.75f, { { 1280, 960 } } },
    { "va-2", "VA662C", F_AGAIN | F_ST4 | F_BITDEPTH12 | F_CG, 1, 1, 12, FOURCC('R', 'G', 'G', 'B'), 2.9f, 2.9f, { { 1920, 1080 } } },
};
static Model models[8];     /* the devices attached, in the order found: cameras, filter wheels, AAFs, guide cameras */
enum { AMBIENT = 200, VOLTAGE_MAX = 1000, FAN_MAX = 3, HEAT_LEVELS = 2, GAIN_MIN = 100, GAIN_MAX = 3000 };
enum { EXPO_MIN = 100, EXPO_MAX = 3600000000u };

typedef struct { uint32_t res, x, y, w, h, bin, expo, raw, wide; uint16_t gain, black; int skip, negative; } Shot;
typedef struct {
    const Model *m;
    Shot now, frame;             /* the settings now; those of the frame taken */
    int opt[0x16], speed, hz, vignet, autoexpo, started, pending, openerr;
    uint16_t lo[4], hi[4];
    double readyAt, guideUntil, temp, tempAt;
} Cam;

static double clock_s(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static int env_count(const char *name, int def)
{
    const char *n = getenv(name);
    int count = n ? atoi(n) : def;
    return count < 0 || count > 2 ? def : count;
}

int Toupcam_Count(void)
{
    int n = 0, k[4] = { env_count("TOUPCAM_COUNT", 2), env_count("TOUPCAM_FILTERWHEELS", 0), env_count("TOUPCAM_AAFS", 0),
                        env_count("TOUPCAM_GUIDERS", 0) };
    for (int g = 0; g < 4; g++)
        for (int i = 0; i < k[g]; i++) models[n++] = all[2 * g + i];
    return n;
}

/* Camera i's id and model: name, flags, top speed, number of resolutions, bits, pixel size. */
int Toupcam_Info(int i, const char **id, const char **name, uint64_t *flag, uint32_t *maxspeed, uint32_t *preview,
                 float *xpix, float *ypix)
{
    if (i < 0 || i >= Toupcam_Count()) return E_INVALIDARG;
    const Model *m = &models[i];
    *id = m->id; *name = m->name; *flag = m->flag; *maxspeed = m->maxspeed; *preview = m->preview;
    *xpix = m->xpix; *ypix = m->ypix;
    return S_OK;
}

int Toupcam_Res(int i, uint32_t r, uint32_t *w, uint32_t *h)
{
    if (i < 0 || i >= Toupcam_Count() || r >= models[i].preview) return E_INVALIDARG;
    *w = models[i].res[r].w; *h = models[i].res[r].h;
    return S_OK;
}

/* The accessories' options and AAF actions (their ids as the managed wrapper stand-in gives them) */
enum { FILTERWHEEL_SLOT = 0x16, FILTERWHEEL_POSITION, FILTERWHEEL, OPEN_ERRORCODE };
enum { AAF_SETPOSITION, AAF_GETPOSITION, AAF_ISMOVING, AAF_HALT, AAF_GETMAXINCREMENT, AAF_GETMAXSTEP, AAF_GETFINE,
       AAF_GETTEMP };

/* An accessory's state, kept while it is closed: handles open, slots (wheel), a move from `from` to `to` in the
   time t0..t1 (slots or steps), top step, fine value and temperature in 0.1 C (AAF). */
typedef struct { int open, slots, from, to, max, fine, temp; double t0, t1; } Acc;
static Acc acc[4] = { { .slots = 8 }, { .slots = 0 }, { .max = 10000, .fine = 5, .temp = 215 }, { .max = 5000, .temp = 187 } };

static Acc *acc_of(Cam *c)
{
    for (int k = 0; k < 4; k++)
        if (c->m->id == all[2 + k].id) return &acc[k];
    return NULL;
}

/* Where a move stands now: a wheel reads -1 until it has arrived, an AAF its step on the way. */
static int where(Acc *a, int wheel)
{
    double t = clock_s();
    if (t >= a->t1) return a->to;
    return wheel ? -1 : a->from + (int)((a->to - a->from) * (t - a->t0) / (a->t1 - a->t0));
}

static void move(Acc *a, int from, int to, double seconds)
{
    a->from = from; a->to = to; a->t0 = clock_s(); a->t1 = a->t0 + seconds;
}

static int acc_put_Option(Cam *c, Acc *a, uint32_t o, int v)
{
    if (!(c->m->flag & F_FILTERWHEEL) || (o != FILTERWHEEL_SLOT && o != FILTERWHEEL_POSITION)) return E_NOTIMPL;
    if (o == FILTERWHEEL_SLOT) {
        if (v != 5 && v != 7 && v != 8) return E_INVALIDARG;
        a->slots = v;
        move(a, 0, 0, 0);
        return S_OK;
    }
    int n = a->slots, to = v & 0xff, steps = n ? (to - a->to + n) % n : 0;
    if (n == 0 || (v & ~0x1ff) || to >= n) return E_INVALIDARG;
    if ((v & 0x100) && n - steps < steps) steps = n - steps;
    move(a, a->to, to, 0.3 * steps);
    return S_OK;
}

static int acc_get_Option(Cam *c, Acc *a, uint32_t o, int *v)
{
    int wheel = (c->m->flag & F_FILTERWHEEL) != 0;
    switch (o) {
    case OPEN_ERRORCODE: *v = c->openerr; return S_OK;
    case FILTERWHEEL: if (!wheel) break; *v = 1; return S_OK;
    case FILTERWHEEL_SLOT: if (!wheel) break; *v = a->slots; return S_OK;
    case FILTERWHEEL_POSITION: if (!wheel) break; *v = where(a, 1); return S_OK;
    }
    return E_NOTIMPL;
}

int Toupcam_AAF(Cam *c, int action, int v, int *out)
{
    Acc *a = acc_of(c);
    *out = 0;
    if (!a || !(c->m->flag & F_AAF)) return E_NOTIMPL;
    int pos = where(a, 0);
    switch (action) {
    case AAF_SETPOSITION:
        if (v < 0 || v > a->max) return E_INVALIDARG;
        move(a, pos, v, abs(v - pos) / 2000.0);
        return S_OK;
    case AAF_GETPOSITION: *out = pos; return S_OK;
    case AAF_ISMOVING: *out = clock_s() < a->t1; return S_OK;
    case AAF_HALT: move(a, pos, pos, 0); return S_OK;
    case AAF_GETMAXINCREMENT: case AAF_GETMAXSTEP: *out = a->max; return S_OK;
    case AAF_GETFINE: if (!a->fine) return E_NOTIMPL; *out = a->fine; return S_OK;
    case AAF_GETTEMP: *out = a->temp; return S_OK;
    }
    return E_INVALIDARG;
}

/* "@id" opens that camera, NULL or "" the first; NULL when there is none. */
Cam *Toupcam_Open(const char *id)
{
    for (int i = 0; i < Toupcam_Count(); i++) {
        if (id && *id && strcmp(id + (*id == '@'), models[i].id) != 0) continue;
        Cam *c = calloc(1, sizeof *c);
        c->m = &models[i];
        c->now = (Shot){ 0, 0, 0, 0, 0, 1, 10000, 0, 0, GAIN_MIN, 0, 0, 0 };
        c->opt[BINNING] = 1; c->opt[CG] = 1; c->opt[TECTARGET] = -100;
        c->speed = c->m->maxspeed;
        for (int k = 0; k < 4; k++) c->hi[k] = 255;
        c->temp = AMBIENT; c->tempAt = clock_s();
        Acc *a = acc_of(c);
        if (a && a->open++) c->openerr = E_BUSY;
        return c;
    }
    return NULL;
}

void Toupcam_Close(Cam *c) { Acc *a = acc_of(c); if (a) a->open--; free(c); }

static void cool(Cam *c)
{
    double t = clock_s(), goal = c->opt[TEC] ? c->opt[TECTARGET] : AMBIENT, step = (t - c->tempAt) * 10;
    c->temp = c->temp < goal ? (c->temp + step > goal ? goal : c->temp + step) : (c->temp - step < goal ? goal : c->temp - step);
    c->tempAt = t;
}

/* Whether the camera has what the option needs: E_NOTIMPL where it doesn't. */
static int has(Cam *c, uint32_t o)
{
    uint64_t f = c->m->flag;
    switch (o) {
    case TRIGGER: case BINNING: case RAW: return 1;
    case BITDEPTH: return c->m->bits > 8;
    case CG: return (f & F_CG) != 0;
    case TEC: case TECTARGET: case TEC_VOLTAGE: case TEC_VOLTAGE_MAX: return (f & F_TEC) != 0;
    case FAN: return (f & F_FAN) != 0;
    case HEAT: case HEAT_MAX: return (f & F_HEAT) != 0;
    case LOW_NOISE: return (f & F_LOW_NOISE) != 0;
    case BLACKLEVEL: return (f & F_BLACKLEVEL) != 0;
    }
    return 0;
}

int Toupcam_put_Option(Cam *c, uint32_t o, int v)
{
    if (acc_of(c)) return acc_put_Option(c, acc_of(c), o, v);
    o &= 0x7fffffff;
    if (o >= 0x16 || !has(c, o) || o == TEC_VOLTAGE || o == TEC_VOLTAGE_MAX || o == HEAT_MAX) return E_NOTIMPL;
    int lo = 0, hi = 1;
    switch (o) {
    case BINNING: lo = 1; hi = 0x84; if ((v & 0x7f) < 1 || (v & 0x7f) > 4) return E_INVALIDARG; break;
    case TECTARGET: lo = -500; hi = 400; break;
    case FAN: hi = FAN_MAX; break;
    case HEAT: hi = HEAT_LEVELS; break;
    case BLACKLEVEL: hi = 31 << 6; break;
    }
    if (v < lo || v > hi) return E_INVALIDARG;
    if ((o == RAW || o == BITDEPTH) && c->started) return E_UNEXPECTED;   /* the frame format is fixed while running */
    cool(c);
    c->opt[o] = v;
    return S_OK;
}

int Toupcam_get_Option(Cam *c, uint32_t o, int *v)
{
    if (acc_of(c)) return acc_get_Option(c, acc_of(c), o, v);
    o &= 0x7fffffff;
    if (o >= 0x16 || !has(c, o)) return E_NOTIMPL;
    cool(c);
    if (o == TEC_VOLTAGE) {
        double p = c->opt[TEC] ? (AMBIENT - c->opt[TECTARGET]) / 400.0 : 0;
        *v = (int)(VOLTAGE_MAX * (p < 0 ? 0 : p > 1 ? 1 : p));
    }
    else *v = o == TEC_VOLTAGE_MAX ? VOLTAGE_MAX : o == HEAT_MAX ? HEAT_LEVELS : c->opt[o];
    return S_OK;
}

/* A resolution change also resets the region (it is given in the resolution's pixels); not while running. */
int Toupcam_put_eSize(Cam *c, uint32_t r)
{
    if (r >= c->m->preview) return E_INVALIDARG;
    if (c->started) return E_UNEXPECTED;
    c->now.res = r;
    c->now.x = c->now.y = c->now.w = c->now.h = 0;
    return S_OK;
}

int Toupcam_get_eSize(Cam *c, uint32_t *r) { *r = c->now.res; return S_OK; }

int Toupcam_get_Resolution(Cam *c, uint32_t r, int *w, int *h)
{
    if (r >= c->m->preview) return E_INVALIDARG;
    *w = c->m->res[r].w; *h = c->m->res[r].h;
    return S_OK;
}

int Toupcam_get_Size(Cam *c, int *w, int *h) { return Toupcam_get_Resolution(c, c->now.res, w, h); }

int Toupcam_get_ExpTimeRange(Cam *c, uint32_t *mn, uint32_t *mx, uint32_t *def)
{
    *mn = EXPO_MIN; *mx = EXPO_MAX; *def = 10000;
    return S_OK;
}

int Toupcam_put_ExpoTime(Cam *c, uint32_t us)
{
    if (us < EXPO_MIN || us > EXPO_MAX) return E_INVALIDARG;
    c->now.expo = us;
    return S_OK;
}

int Toupcam_get_ExpoAGainRange(Cam *c, uint16_t *mn, uint16_t *mx, uint16_t *def)
{
    *mn = GAIN_MIN; *mx = GAIN_MAX; *def = GAIN_MIN;
    return S_OK;
}

int Toupcam_get_ExpoAGain(Cam *c, uint16_t *g) { *g = c->now.gain; return S_OK; }

int Toupcam_put_ExpoAGain(Cam *c, uint16_t g)
{
    if (g < GAIN_MIN || g > GAIN_MAX) return E_INVALIDARG;
    c->now.gain = g;
    return S_OK;
}

/* The small settings: speed 0..maxspeed, mains 0..2, the rest on or off. */
int Toupcam_put_Speed(Cam *c, uint16_t v) { if (v > c->m->maxspeed) return E_INVALIDARG; c->speed = v; return S_OK; }
int Toupcam_put_HZ(Cam *c, int v) { if (v < 0 || v > 2) return E_INVALIDARG; c->hz = v; return S_OK; }
int Toupcam_put_Mode(Cam *c, int skip) { c->now.skip = skip != 0; return S_OK; }
int Toupcam_put_Negative(Cam *c, int v) { c->now.negative = v != 0; return S_OK; }
int Toupcam_put_VignetEnable(Cam *c, int v) { c->vignet = v != 0; return S_OK; }
int Toupcam_put_AutoExpoEnable(Cam *c, int v) { c->autoexpo = v != 0; return S_OK; }
int Toupcam_get_MonoMode(Cam *c) { return (c->m->flag & F_MONO) ? S_OK : S_FALSE; }
int Toupcam_get_MaxBitDepth(Cam *c) { return c->m->bits; }
int Toupcam_get_FanMaxSpeed(Cam *c) { return (c->m->flag & F_FAN) ? FAN_MAX : 0; }

/* The output levels of each channel of an 8 or 24-bit (not raw) frame. */
int Toupcam_put_LevelRange(Cam *c, const uint16_t *lo, const uint16_t *hi)
{
    for (int k = 0; k < 4; k++) if (lo[k] >= hi[k] || hi[k] > 255) return E_INVALIDARG;
    memcpy(c->lo, lo, sizeof c->lo); memcpy(c->hi, hi, sizeof c->hi);
    return S_OK;
}

/* x, y, w, h in the pixels of the resolution in use, y from the bottom; all 0 is the whole resolution. */
int Toupcam_put_Roi(Cam *c, uint32_t x, uint32_t y, uint32_t w, uint32_t h)
{
    const Res *r = &c->m->res[c->now.res];
    if ((x | y | w | h) != 0 && (w == 0 || h == 0 || x + w > r->w || y + h > r->h || x + w < x || y + h < y))
        return E_INVALIDARG;
    c->now.x = x; c->now.y = y; c->now.w = w; c->now.h = h;
    return S_OK;
}

int Toupcam_get_RawFormat(Cam *c, uint32_t *fourcc, uint32_t *bits)
{
    *fourcc = c->m->fourcc ? c->m->fourcc : FOURCC('G', 'R', 'E', 'Y');
    *bits = c->opt[BITDEPTH] ? c->m->bits : 8;
    return S_OK;
}

int Toupcam_get_PixelSize(Cam *c, uint32_t r, float *x, float *y)
{
    if (r >= c->m->preview) return E_INVALIDARG;
    uint32_t b = c->m->res[0].w / c->m->res[r].w;
    *x = c->m->xpix * b; *y = c->m->ypix * b;
    return S_OK;
}

int Toupcam_get_Temperature(Cam *c, int16_t *t)
{
    if (!(c->m->flag & F_GETTEMPERATURE)) return E_NOTIMPL;
    cool(c);
    *t = (int16_t)(c->temp < 0 ? c->temp - 0.5 : c->temp + 0.5);
    return S_OK;
}

int Toupcam_StartPullMode(Cam *c) { c->started = 1; c->pending = 0; return S_OK; }
int Toupcam_Stop(Cam *c) { c->started = c->pending = 0; return S_OK; }
int Toupcam_Flush(Cam *c) { c->pending = 0; return S_OK; }

/* 1 takes a frame with the settings of now; 0 drops the one being taken. */
int Toupcam_Trigger(Cam *c, uint16_t n)
{
    if (!c->started || !c->opt[TRIGGER]) return E_UNEXPECTED;
    if (n == 0) { c->pending = 0; return S_OK; }
    c->frame = c->now;
    c->frame.bin = c->opt[BINNING] & 0x7f;
    c->frame.raw = c->opt[RAW];
    c->frame.wide = c->opt[BITDEPTH] && c->m->bits > 8;
    c->frame.black = (uint16_t)c->opt[BLACKLEVEL];
    if (c->frame.w == 0) { c->frame.w = c->m->res[c->frame.res].w; c->frame.h = c->m->res[c->frame.res].h; }
    c->readyAt = clock_s() + c->frame.expo / 1e6;
    c->pending = 1;
    return S_OK;
}

/* The size of the frame that a trigger would take now. */
int Toupcam_get_FinalSize(Cam *c, int *w, int *h)
{
    int bin = c->opt[BINNING] & 0x7f;
    *w = (c->now.w ? c->now.w : c->m->res[c->now.res].w) / bin;
    *h = (c->now.w ? c->now.h : c->m->res[c->now.res].h) / bin;
    return S_OK;
}

/* The frame taken, once ready: its size, and with a buffer of len bytes (len < 0: not checked) its pixels (then it
   is gone). Raw frames are 1 or 2 bytes a pixel; rows are rowPitch bytes apart, else (0) not padded for raw
   frames and padded to 4 bytes for bits 8 (grey) and 24 (RGB), or (-1) not padded. No still images. */
int Toupcam_PullImageWithRowPitch(Cam *c, uint8_t *buf, int len, int still, int bits, int rowPitch, uint32_t *width,
                                  uint32_t *height)
{
    if (still) return E_NOTIMPL;
    if (!c->pending || clock_s() < c->readyAt) return E_PENDING;
    const Shot *f = &c->frame;
    const Res *full = &c->m->res[0], *r = &c->m->res[f->res];
    uint32_t w = f->w / f->bin, h = f->h / f->bin, hw = full->w / r->w, top = r->h - f->y - f->h, max = (1u << c->m->bits) - 1;
    *width = w; *height = h;
    if (!buf) return S_OK;
    uint32_t tight = w * (f->raw ? (f->wide ? 2 : 1) : (bits == 24 ? 3 : 1));
    uint32_t pitch = rowPitch > 0 ? (uint32_t)rowPitch : rowPitch < 0 || f->raw ? tight : (tight + 3) / 4 * 4;
    if (pitch < tight || (len >= 0 && h && (uint64_t)(h - 1) * pitch + tight > (uint64_t)len)) return E_INVALIDARG;
    c->pending = 0;
    for (uint32_t j = 0; j < h; j++)
        for (uint32_t i = 0; i < w; i++) {
            double fx = (f->x + i * f->bin + f->bin / 2.0) * hw / full->w, fy = (top + j * f->bin + f->bin / 2.0) * hw / full->h;
            double v = max * (0.02 + 0.09 * (fx + fy)) * f->expo / 1e6 * f->gain / GAIN_MIN * (f->skip ? 1 : hw * hw) + f->black;
            uint32_t a = v > max ? max : (uint32_t)v;
            if (f->negative) a = max - a;
            uint8_t *p = buf + j * pitch;
            if (f->raw && f->wide) { p[2 * i] = a & 0xff; p[2 * i + 1] = a >> 8; continue; }
            a >>= c->m->bits - 8;
            if (f->raw) { p[i] = a; continue; }
            for (int k = 0; k < (bits == 24 ? 3 : 1); k++) {
                int l = ((int)(a * (4 - k) / 4) - c->lo[k]) * 255 / (c->hi[k] - c->lo[k]);
                p[bits == 24 ? 3 * i + k : i] = l < 0 ? 0 : l > 255 ? 255 : l;
            }
        }
    return S_OK;
}

int Toupcam_PullImage(Cam *c, uint8_t *buf, int bits, uint32_t *width, uint32_t *height)
{
    return Toupcam_PullImageWithRowPitch(c, buf, -1, 0, bits, 0, width, height);
}

/* A guide pulse: direction 0..3 (north, south, east, west), for ms milliseconds. */
int Toupcam_ST4PlusGuide(Cam *c, int dir, int ms)
{
    if (!(c->m->flag & F_ST4)) return E_NOTIMPL;
    if (dir < 0 || dir > 3 || ms < 0) return E_INVALIDARG;
    c->guideUntil = clock_s() + ms / 1000.0;
    return S_OK;
}

/* S_OK while a pulse runs, S_FALSE when none does. */
int Toupcam_ST4PlusGuideState(Cam *c)
{
    if (!(c->m->flag & F_ST4)) return E_NOTIMPL;
    return clock_s() < c->guideUntil ? S_OK : S_FALSE;
}
