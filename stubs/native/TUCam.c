/* Stand-in for the TUCAM camera SDK (TUCam.dll, imported by 046's wrapper TUCAMERA.TUCamera): the functions that
   the wrapper imports, over two cameras kept in a small state (not the hardware). Camera 0 is a USB3 1024 x 768
   with resolutions 1024x768, 512x384 and 256x192 (binning 1, 2, 4), a fan of four gears, on-sensor cooling and an
   LED switch, gain modes (HDR, high, low), a black level and defect-pixel correction; camera 1 a USB2 640 x 480
   with 640x480 and 320x240, a gain of 0 to 30 and none of the rest, and the pseudo-colour product id. TUCAM_COUNT
   (0..2, default 2) says how many are attached. Settings stay while the program runs, as a powered camera keeps
   them across opening and closing. A frame is made from the region, resolution (binning sums the pixels),
   exposure time, gain and black level: a gradient of 100 to 1000 electrons per second and pixel across the
   sensor, times the gain (modes HDR 1, high 4, low 0.5; a level g: 1 + g / 10), plus the black level. It is
   ready one exposure time after the capture starts, whatever the trigger mode: no trigger line comes in here.
   The sensor runs towards 25 degrees less 5 per fan gear, less 10 with on-sensor cooling, at 1 degree a second. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

enum { SUCCESS = 0, FAILURE = -1, NOT_SUPPORT = -2, INVALID_PARAM = -3, BUSY = -4, TIMEOUT = -5 };
enum { DI_BUS, DI_CAMER, DI_MODEL, DI_ID1, DI_FIRMWARE };
enum { USB2 = 2, USB3 = 3 };
enum { C_RESOLUTION, C_FANGEAR, C_ONSENSORTECT, C_ENABLELED, C_HDGAIN, C_END };
enum { P_GAIN, P_EXPOSURE, P_BLACKLEVEL, P_TEMPERATURE, P_DPC, P_END };

typedef struct { uint32_t idx; void *h; } Open;
typedef struct { int32_t id, value; char *text; int32_t size; } ValueInfo;
typedef struct { int32_t id; double value; char *text; int32_t size; } ValueText;
typedef struct { int32_t type; char *buf; int32_t size; } RegRW;
typedef struct { int32_t id, min, max; } CapaAttr;
typedef struct { int32_t id, chn; double min, max; } PropAttr;
typedef struct { int32_t mode, exp, edge, delay, frames; } Trigger;
typedef struct { int32_t port, mode, edge, delay, width; } TrgOut;
typedef struct { int32_t enable, x, y, w, h; } Roi;
typedef struct { uint16_t *buf; int32_t w, h; } Frame;

typedef struct {
    const char *model, *serial, *firmware;
    int id1, bus, pid, width, height;
    int capaMax[C_END];                   /* highest value of each capability, -1: not supported */
    double propMin[P_END], propMax[P_END]; /* min > max: not supported */
    int open, capa[C_END], outPort, capturing;
    double prop[P_END], temp, tempAt, start;
    Trigger trig;
    TrgOut out[3];
    Roi roi;
    uint16_t *buf;
} Cam;

static Cam cams[2];
static int count, inited;

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static void init(void)
{
    static int done;
    if (done) return;
    done = 1;
    for (int i = 0; i < 2; i++) {
        Cam *c = &cams[i];
        c->model = i ? "CAM-B120" : "CAM-A400";
        c->serial = i ? NULL : "A400-77310052";
        c->firmware = i ? "1.4.2" : "2.1.0";
        c->id1 = i ? 0xBEEF : 0x1A2B3C;
        c->bus = i ? USB2 : USB3;
        c->pid = i ? 0x0A02 : 0x0A01;
        c->width = i ? 640 : 1024;
        c->height = i ? 480 : 768;
        int capa[2][C_END] = { { 2, 3, 1, 1, -1 }, { 1, -1, -1, -1, -1 } };
        double pmin[2][P_END] = { { 0, 0, 0, -50, 0 }, { 0, 0, 1, -50, 1 } };
        double pmax[2][P_END] = { { 2, 3600000, 255, 80, 3 }, { 30, 3600000, 0, 80, 0 } };
        memcpy(c->capaMax, capa[i], sizeof c->capaMax);
        memcpy(c->propMin, pmin[i], sizeof c->propMin);
        memcpy(c->propMax, pmax[i], sizeof c->propMax);
        c->capa[C_FANGEAR] = !i;
        c->capa[C_ENABLELED] = !i;
        c->prop[P_EXPOSURE] = 10;
        c->prop[P_BLACKLEVEL] = i ? 0 : 100;
        c->trig = (Trigger){ 0, 0, 0, 0, 1 };
        c->out[0] = (TrgOut){ 0, 4, 0, 0, 5000 };   /* readout end */
        c->out[1] = (TrgOut){ 1, 3, 0, 0, 5000 };   /* global exposure */
        c->out[2] = (TrgOut){ 2, 2, 0, 0, 5000 };   /* exposure start */
        c->temp = 25;
        c->tempAt = now();
    }
}

/* A handle is an open camera of this library. */
static Cam *find(void *h)
{
    for (int i = 0; i < count; i++) if (h == &cams[i] && cams[i].open) return &cams[i];
    return NULL;
}
#define CAMERA(h) Cam *c = find(h); if (!c) return FAILURE;

static void cool(Cam *c)
{
    double t = now(), goal = 25 - 5 * c->capa[C_FANGEAR] - 10 * c->capa[C_ONSENSORTECT], step = t - c->tempAt;
    c->temp = c->temp < goal ? (c->temp + step > goal ? goal : c->temp + step) : (c->temp - step < goal ? goal : c->temp - step);
    c->tempAt = t;
}

static int text(char *to, int size, const char *s)
{
    if (!to || size < 1) return INVALID_PARAM;
    snprintf(to, size, "%s", s);
    return SUCCESS;
}

int TUCAM_Api_Init(int32_t *n)
{
    init();
    const char *e = getenv("TUCAM_COUNT");
    count = e ? atoi(e) : 2;
    if (count < 0 || count > 2) count = 2;
    inited = 1;
    *n = count;
    return count ? SUCCESS : FAILURE;
}

int TUCAM_Dev_Close(void *h)
{
    CAMERA(h)
    free(c->buf);
    c->buf = NULL;
    c->open = c->capturing = 0;
    return SUCCESS;
}

int TUCAM_Api_Uninit(void)
{
    for (int i = 0; i < count; i++) TUCAM_Dev_Close(&cams[i]);
    inited = 0;
    return SUCCESS;
}

int TUCAM_Dev_Open(Open *o)
{
    if (!inited || o->idx >= (uint32_t)count) return FAILURE;
    Cam *c = &cams[o->idx];
    if (c->open) return BUSY;
    c->open = 1;
    c->roi.enable = 0;
    o->h = c;
    return SUCCESS;
}

int TUCAM_Dev_GetInfo(void *h, ValueInfo *v)
{
    CAMERA(h)
    switch (v->id) {
    case DI_BUS: v->value = c->bus; return SUCCESS;
    case DI_CAMER: v->value = c->pid; return SUCCESS;
    case DI_ID1: v->value = c->id1; return SUCCESS;
    case DI_MODEL: v->value = strlen(c->model); return text(v->text, v->size, c->model);
    case DI_FIRMWARE: v->value = strlen(c->firmware); return text(v->text, v->size, c->firmware);
    }
    return INVALID_PARAM;
}

/* Only camera 0 has the chip register that holds its serial number. */
int TUCAM_Reg_Read(void *h, RegRW rw)
{
    CAMERA(h)
    if (rw.type != 0 || !c->serial) return NOT_SUPPORT;
    return text(rw.buf, rw.size, c->serial);
}

int TUCAM_Capa_GetAttr(void *h, CapaAttr *a)
{
    CAMERA(h)
    if (a->id < 0 || a->id >= C_END) return INVALID_PARAM;
    if (c->capaMax[a->id] < 0) return NOT_SUPPORT;
    a->min = 0;
    a->max = c->capaMax[a->id];
    return SUCCESS;
}

int TUCAM_Capa_GetValue(void *h, int id, int32_t *v)
{
    CapaAttr a = { id };
    int r = TUCAM_Capa_GetAttr(h, &a);
    if (r == SUCCESS) *v = find(h)->capa[id];
    return r;
}

/* A new resolution drops the region; it can't change during a capture. */
int TUCAM_Capa_SetValue(void *h, int id, int v)
{
    CapaAttr a = { id };
    int r = TUCAM_Capa_GetAttr(h, &a);
    if (r != SUCCESS) return r;
    Cam *c = find(h);
    if (v < a.min || v > a.max) return INVALID_PARAM;
    if (id == C_RESOLUTION && c->capturing) return BUSY;
    cool(c);
    c->capa[id] = v;
    if (id == C_RESOLUTION) c->roi.enable = 0;
    return SUCCESS;
}

int TUCAM_Capa_GetValueText(void *h, ValueText *t)
{
    static const char *gears[] = { "Off", "Low", "Medium", "High" };
    CapaAttr a = { t->id };
    int r = TUCAM_Capa_GetAttr(h, &a), v = (int)t->value;
    if (r != SUCCESS) return r;
    Cam *c = find(h);
    if (v < a.min || v > a.max) return INVALID_PARAM;
    char s[32];
    if (t->id == C_RESOLUTION) snprintf(s, sizeof s, "%dx%d", c->width >> v, c->height >> v);
    else snprintf(s, sizeof s, "%s", t->id == C_FANGEAR ? gears[v] : v ? "On" : "Off");
    return text(t->text, t->size, s);
}

int TUCAM_Prop_GetAttr(void *h, PropAttr *a)
{
    CAMERA(h)
    if (a->id < 0 || a->id >= P_END || a->chn != 0) return INVALID_PARAM;
    if (c->propMin[a->id] > c->propMax[a->id]) return NOT_SUPPORT;
    a->min = c->propMin[a->id];
    a->max = c->propMax[a->id];
    return SUCCESS;
}

int TUCAM_Prop_GetValue(void *h, int id, double *v, int chn)
{
    PropAttr a = { id, chn };
    int r = TUCAM_Prop_GetAttr(h, &a);
    if (r != SUCCESS) return r;
    Cam *c = find(h);
    cool(c);
    *v = id == P_TEMPERATURE ? c->temp : c->prop[id];
    return SUCCESS;
}

/* The temperature is only read; the exposure time (ms) can't change during a capture. */
int TUCAM_Prop_SetValue(void *h, int id, double v, int chn)
{
    PropAttr a = { id, chn };
    int r = TUCAM_Prop_GetAttr(h, &a);
    if (r != SUCCESS) return r;
    Cam *c = find(h);
    if (id == P_TEMPERATURE) return NOT_SUPPORT;
    if (v < a.min || v > a.max) return INVALID_PARAM;
    if (id == P_EXPOSURE && c->capturing) return BUSY;
    c->prop[id] = v;
    return SUCCESS;
}

int TUCAM_Cap_GetTrigger(void *h, Trigger *t) { CAMERA(h) *t = c->trig; return SUCCESS; }

int TUCAM_Cap_SetTrigger(void *h, Trigger t)
{
    CAMERA(h)
    if (t.mode < 0 || t.mode > 3 || t.exp < 0 || t.exp > 1 || t.edge < 0 || t.edge > 1 || t.delay < 0 || t.delay > 10000000 || t.frames < 1)
        return INVALID_PARAM;
    c->trig = t;
    return SUCCESS;
}

/* The camera reports the port last set, with its settings. */
int TUCAM_Cap_GetTriggerOut(void *h, TrgOut *o) { CAMERA(h) *o = c->out[c->outPort]; return SUCCESS; }

int TUCAM_Cap_SetTriggerOut(void *h, TrgOut o)
{
    CAMERA(h)
    if (o.port < 0 || o.port > 2 || o.mode < 0 || o.mode > 4 || o.edge < 0 || o.edge > 1 || o.delay < 0 || o.delay > 10000000
        || o.width < 1 || o.width > 10000000)
        return INVALID_PARAM;
    c->out[o.port] = o;
    c->outPort = o.port;
    return SUCCESS;
}

/* The region is in pixels of the current resolution and must lie inside it. */
int TUCAM_Cap_SetROI(void *h, Roi r)
{
    CAMERA(h)
    int w = c->width >> c->capa[C_RESOLUTION], hh = c->height >> c->capa[C_RESOLUTION];
    if (c->capturing) return BUSY;
    if (r.enable && (r.x < 0 || r.y < 0 || r.w < 1 || r.h < 1 || r.x + r.w > w || r.y + r.h > hh)) return INVALID_PARAM;
    c->roi = r;
    return SUCCESS;
}

int TUCAM_Cap_Start(void *h, uint32_t mode)
{
    CAMERA(h)
    if (c->capturing) return BUSY;
    if (mode > 3) return INVALID_PARAM;
    int b = c->capa[C_RESOLUTION];
    if (!c->roi.enable) c->roi = (Roi){ 0, 0, 0, c->width >> b, c->height >> b };
    free(c->buf);
    c->buf = malloc(sizeof *c->buf * c->roi.w * c->roi.h);
    c->capturing = 1;
    c->start = now();
    return SUCCESS;
}

int TUCAM_Cap_Stop(void *h)
{
    CAMERA(h)
    c->capturing = 0;
    free(c->buf);
    c->buf = NULL;
    return SUCCESS;
}

/* Waits up to ms for the exposure to end, then makes the frame; the next one starts at once. */
int TUCAM_Buf_WaitForFrame(void *h, Frame *f, int ms)
{
    CAMERA(h)
    if (!c->capturing) return FAILURE;
    double seconds = c->prop[P_EXPOSURE] / 1000, left = c->start + seconds - now();
    if (left > ms / 1000.0) { usleep(ms * 1000); return TIMEOUT; }
    if (left > 0) usleep((useconds_t)(left * 1e6));
    int b = 1 << c->capa[C_RESOLUTION], W = c->width, H = c->height;
    double gain = c->propMax[P_GAIN] > 5 ? 1 + c->prop[P_GAIN] / 10 : (double[]){ 1, 4, 0.5 }[(int)c->prop[P_GAIN]];
    for (int y = 0; y < c->roi.h; y++)
        for (int x = 0; x < c->roi.w; x++) {
            int sx = (c->roi.x + x) * b, sy = (c->roi.y + y) * b;
            double v = (100 + 900.0 * (sx + sy) / (W + H)) * seconds * b * b * gain + c->prop[P_BLACKLEVEL];
            c->buf[y * c->roi.w + x] = v > 65535 ? 65535 : (uint16_t)v;
        }
    f->buf = c->buf;
    f->w = c->roi.w;
    f->h = c->roi.h;
    c->start = now();
    return SUCCESS;
}
