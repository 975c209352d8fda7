/* Stand-in for the NORRETIA camera library (norretiaccd.dll) that 061's wrapper libqhyccd imports: the functions
   that 061 and 102 call, over three cameras kept in a small state (not the hardware). NORRETIA_COUNT (0..3,
   default 3) says how many are attached.
     NORRETIA268M-5f2e81  cooled monochrome, 1040 x 780 with overscan (1024 x 768 from 16,12), bins 1 to 4,
                          gain 0 to 100, 8 or 16 bits, speeds, two read modes, ST4 port, filter wheel port,
                          row-noise removal, calibration, DDR buffer
     MINICAM5F-0b77d4     cooled colour, 656 x 488 (640 x 480 from 8,4), bins 1 and 2, gain 0 to 60, mechanical
                          shutter, ST4 port, filter wheel port (a model whose slot the driver reads back),
                          guide mode switch
     POLEMASTER-9c11e0    a small monochrome guide camera, 320 x 240, no controls but exposure
   A frame is made from the region (in binned pixels), binning, gain, offset, exposure time, shutter and
   overscan setting: a gradient of 100 to 1000 electrons per second and pixel across the sensor, 2 electrons
   per ADU at gain 0 down to 0.5 at gain 100, plus 4 ADU per offset step; the overscan columns and rows hold the
   offset alone; without row-noise removal each row carries a little pattern. It is read out once the exposure
   time has passed, through the DDR buffer, which fills in 8 steps of 15 ms. The sensor runs towards the target
   temperature (or what the manual PWM gives) at 1 degree a second from 20 degrees; the filter wheel turns one
   slot every 0.4 s. */
#include <stdint.h>
#include <string.h>
#include <stdlib.h>
#include <time.h>
#include <unistd.h>

#define ERR 0xFFFFFFFFu

/* The controls, in the order of the wrapper's CONTROL_ID. */
enum { GAIN, OFFSET, EXPOSURE, SPEED, USBTRAFFIC, TRANSFERBIT, CURTEMP, CURPWM, MANULPWM, COOLER, ST4PORT,
       CFWPORT, ROWNOISERE, BIN1X1, BIN2X2, BIN3X3, BIN4X4, BITS16, IS_COLOR, MECHANICALSHUTTER, CALIBRATEFPN,
       IGNOREOVERSCAN, GUIDE_MODE, DDR_CAPACITY, DDR_THRESHOLD, CTRL_END };
#define BIT(x) (1u << (x))

typedef struct {
    const char *id;
    uint32_t controls, w, h, ex, ey, ew, eh, modes, slots;
    double pixel;
    uint8_t fw[2];
    int open, exposing, cancel, shutter, binx, biny, regulating, ddr;
    uint32_t rx, ry, rw, rh, mode, cfw, cfwTarget;
    double value[CTRL_END], start, temp, tempAt, cfwAt;
} Cam;

static const double ambient = 20;
static const char *modeNames[] = { "STANDARD MODE", "EXTEND FULLWELL" };
static const double limits[CTRL_END][4] = {     /* minimum, maximum, step, starting value */
    [GAIN] = {0, 100, 1, 10}, [OFFSET] = {0, 255, 1, 30}, [EXPOSURE] = {1, 3600e6, 1, 20000},
    [SPEED] = {0, 2, 1, 0}, [USBTRAFFIC] = {0, 60, 1, 30}, [TRANSFERBIT] = {8, 16, 8, 16},
    [MANULPWM] = {0, 255, 1, 0}, [COOLER] = {-50, 50, 0.1, 0}, [ROWNOISERE] = {0, 1, 1, 0},
    [IGNOREOVERSCAN] = {0, 1, 1, 0}, [GUIDE_MODE] = {0, 1, 1, 1},
};

#define COOLED (BIT(GAIN) | BIT(OFFSET) | BIT(EXPOSURE) | BIT(USBTRAFFIC) | BIT(CURTEMP) | BIT(CURPWM) | BIT(MANULPWM) \
                | BIT(COOLER) | BIT(ST4PORT) | BIT(CFWPORT) | BIT(BIN1X1) | BIT(BIN2X2) | BIT(BITS16) | BIT(IGNOREOVERSCAN))
static Cam cams[3] = {
    { "NORRETIA268M-5f2e81", COOLED | BIT(SPEED) | BIT(TRANSFERBIT) | BIT(ROWNOISERE) | BIT(BIN3X3) | BIT(BIN4X4)
      | BIT(CALIBRATEFPN) | BIT(DDR_CAPACITY) | BIT(DDR_THRESHOLD), 1040, 780, 16, 12, 1024, 768, 2, 7, 3.76, {0x35, 12} },
    { "MINICAM5F-0b77d4", COOLED | BIT(IS_COLOR) | BIT(MECHANICALSHUTTER) | BIT(GUIDE_MODE),
      656, 488, 8, 4, 640, 480, 1, 5, 4.63, {0xA1, 3} },
    { "POLEMASTER-9c11e0", BIT(EXPOSURE) | BIT(BIN1X1), 320, 240, 0, 0, 320, 240, 1, 0, 6.0, {0x21, 9} },
};

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static int count(void)
{
    const char *n = getenv("NORRETIA_COUNT");
    int k = n ? atoi(n) : 3;
    return k < 0 || k > 3 ? 3 : k;
}

static Cam *camera(void *h)
{
    for (int i = 0; i < 3; i++) if (h == &cams[i] && cams[i].open) return &cams[i];
    return NULL;
}
#define CAMERA Cam *c = camera(h); if (!c) return ERR;
#define HAS(c, x) ((c)->controls & BIT(x))

/* The largest value of a control on this camera. */
static double top(Cam *c, int id) { return id == GAIN && HAS(c, IS_COLOR) ? 60 : limits[id][1]; }

/* The sensor temperature runs at 1 degree a second towards the target (regulating) or what the manual PWM gives;
   the cooler reaches at most 40 degrees below the ambient. */
static void cool(Cam *c)
{
    double t = now(), step = t - c->tempAt;
    double goal = c->regulating ? c->value[COOLER] : ambient - c->value[MANULPWM] / 255 * 40;
    if (goal < ambient - 40) goal = ambient - 40;
    c->temp = c->temp < goal ? (c->temp + step > goal ? goal : c->temp + step) : (c->temp - step < goal ? goal : c->temp - step);
    c->tempAt = t;
}

/* The wheel turns one slot at a time towards its target. */
static void turn(Cam *c)
{
    double t = now();
    while (c->cfw != c->cfwTarget && t - c->cfwAt >= 0.4) { c->cfw = (c->cfw + 1) % c->slots; c->cfwAt += 0.4; }
    if (c->cfw == c->cfwTarget) c->cfwAt = t;
}

uint32_t InitNORRETIAResource(void) { return 0; }

uint32_t ScanNORRETIA(void) { return (uint32_t)count(); }

uint32_t GetNORRETIAId(int index, char *id)
{
    if (index < 0 || index >= count()) return ERR;
    strcpy(id, cams[index].id);
    return 0;
}

void *OpenNORRETIA(const char *id)
{
    for (int i = 0; i < count(); i++) {
        Cam *c = &cams[i];
        if (strcmp(id, c->id)) continue;
        if (!c->open) {
            for (int k = 0; k < CTRL_END; k++) c->value[k] = limits[k][3];
            c->binx = c->biny = 1;
            c->rx = c->ry = 0; c->rw = c->w; c->rh = c->h;
            c->exposing = c->cancel = c->shutter = c->regulating = c->ddr = 0;
            c->mode = 0;
            c->temp = ambient; c->tempAt = c->cfwAt = now();
            c->open = 1;
        }
        return c;
    }
    return NULL;
}

uint32_t InitNORRETIA(void *h) { CAMERA return 0; }

uint32_t CloseNORRETIA(void *h) { CAMERA c->open = c->exposing = 0; return 0; }

uint32_t GetNORRETIANumberOfReadModes(void *h, uint32_t *n) { CAMERA *n = c->modes; return 0; }

uint32_t GetNORRETIAReadModeName(void *h, uint32_t mode, char *name)
{
    CAMERA
    if (mode >= c->modes) return ERR;
    strcpy(name, modeNames[mode]);
    return 0;
}

uint32_t SetNORRETIAReadMode(void *h, uint32_t mode) { CAMERA if (mode >= c->modes) return ERR; c->mode = mode; return 0; }

uint32_t SetNORRETIAStreamMode(void *h, uint8_t mode) { CAMERA return mode == 0 ? 0 : ERR; }    /* single frames only */

uint32_t GetNORRETIAChipInfo(void *h, double *chipw, double *chiph, uint32_t *w, uint32_t *ht, double *pixelw,
                             double *pixelh, uint32_t *bpp)
{
    CAMERA
    *w = c->w; *ht = c->h;
    *pixelw = *pixelh = c->pixel;
    *chipw = c->w * c->pixel / 1000; *chiph = c->h * c->pixel / 1000;
    *bpp = 16;
    return 0;
}

uint32_t GetNORRETIAEffectiveArea(void *h, uint32_t *x, uint32_t *y, uint32_t *w, uint32_t *ht)
{
    CAMERA
    *x = c->ex; *y = c->ey; *w = c->ew; *ht = c->eh;
    return 0;
}

uint32_t IsNORRETIAControlAvailable(void *h, int id) { CAMERA return id >= 0 && id < CTRL_END && HAS(c, id) ? 0 : ERR; }

uint32_t GetNORRETIAParamMinMaxStep(void *h, int id, double *min, double *max, double *step)
{
    CAMERA
    if (id < 0 || id >= CTRL_END || !HAS(c, id) || limits[id][1] == 0) return ERR;
    *min = limits[id][0]; *max = top(c, id); *step = limits[id][2];
    return 0;
}

double GetNORRETIAParam(void *h, int id)
{
    Cam *c = camera(h);
    if (!c || id < 0 || id >= CTRL_END || !HAS(c, id)) return ERR;
    cool(c);
    switch (id) {
    case CURTEMP: return c->temp;
    case CURPWM: return c->regulating ? (c->temp >= ambient ? 0 : (ambient - c->temp) / 40 * 255) : c->value[MANULPWM];
    case DDR_CAPACITY: return c->ddr;
    case DDR_THRESHOLD: return 2048;
    default: return c->value[id];
    }
}

uint32_t SetNORRETIAParam(void *h, int id, double value)
{
    CAMERA
    if (id < 0 || id >= CTRL_END || !HAS(c, id) || id == CURTEMP || id == CURPWM || id == DDR_CAPACITY || id == DDR_THRESHOLD)
        return ERR;
    if (limits[id][1] != 0 && (value < limits[id][0] || value > top(c, id))) return ERR;
    if (id == TRANSFERBIT && value != 8 && value != 16) return ERR;
    cool(c);
    if (id == MANULPWM) c->regulating = 0;
    c->value[id] = value;
    return 0;
}

uint32_t ControlNORRETIATemp(void *h, double target)
{
    CAMERA
    if (!HAS(c, COOLER) || target < limits[COOLER][0] || target > limits[COOLER][1]) return ERR;
    cool(c);
    c->value[COOLER] = target;
    c->regulating = 1;
    return 0;
}

uint32_t SetNORRETIABinMode(void *h, uint32_t bx, uint32_t by)
{
    CAMERA
    if (bx != by || bx < 1 || bx > 4 || !HAS(c, BIN1X1 + bx - 1)) return ERR;
    c->binx = bx; c->biny = by;
    return 0;
}

/* The region in binned pixels of the sensor, or of its effective area while overscan is ignored. */
uint32_t SetNORRETIAResolution(void *h, uint32_t x, uint32_t y, uint32_t w, uint32_t ht)
{
    CAMERA
    uint32_t W = (c->value[IGNOREOVERSCAN] ? c->ew : c->w) / c->binx, H = (c->value[IGNOREOVERSCAN] ? c->eh : c->h) / c->biny;
    if (w < 1 || ht < 1 || x + w > W || y + ht > H) return ERR;
    c->rx = x; c->ry = y; c->rw = w; c->rh = ht;
    return 0;
}

uint32_t ControlNORRETIAShutter(void *h, int status)
{
    CAMERA
    if (!HAS(c, MECHANICALSHUTTER) || status < 0 || status > 1) return ERR;
    c->shutter = status;
    return 0;
}

uint32_t ExpNORRETIASingleFrame(void *h)
{
    CAMERA
    c->exposing = 1;
    c->cancel = 0;
    c->start = now();
    return 0;
}

uint32_t CancelNORRETIAExposingAndReadout(void *h) { CAMERA c->cancel = 1; c->exposing = 0; return 0; }

/* Waits for the exposure to end, reads it out through the DDR buffer and makes the frame. */
uint32_t C_GetNORRETIASingleFrame(void *h, uint32_t *w, uint32_t *ht, uint32_t *bpp, uint32_t *channels, uint8_t *buf)
{
    CAMERA
    if (!c->exposing) return ERR;
    double seconds = c->value[EXPOSURE] / 1e6;
    while (!c->cancel && now() < c->start + seconds) usleep(2000);
    for (int i = 1; i <= 8 && !c->cancel; i++) { c->ddr = i * 512; usleep(15000); }
    c->ddr = 0;
    if (c->cancel) return ERR;
    c->exposing = 0;
    int b = c->binx, bits = (int)c->value[TRANSFERBIT], ignore = c->value[IGNOREOVERSCAN] != 0;
    double eperadu = 2.0 / (1 + c->value[GAIN] / 33.3), bias = 4 * c->value[OFFSET];
    for (uint32_t y = 0; y < c->rh; y++)
        for (uint32_t x = 0; x < c->rw; x++) {
            int sx = (c->rx + x) * b + (ignore ? c->ex : 0), sy = (c->ry + y) * b + (ignore ? c->ey : 0);
            int active = sx >= (int)c->ex && sx < (int)(c->ex + c->ew) && sy >= (int)c->ey && sy < (int)(c->ey + c->eh);
            double electrons = active && !c->shutter ? (100 + 900.0 * (sx + sy) / (c->w + c->h)) * seconds * b * b : 0;
            double v = electrons / eperadu + bias + (c->value[ROWNOISERE] ? 0 : sy * 37 % 16);
            int p = v > 65535 ? 65535 : (int)v;
            if (bits == 8) buf[y * c->rw + x] = p >> 8;
            else { buf[(y * c->rw + x) * 2] = p & 0xff; buf[(y * c->rw + x) * 2 + 1] = p >> 8; }
        }
    *w = c->rw; *ht = c->rh; *bpp = bits; *channels = 1;
    return 0;
}

uint32_t ControlNORRETIAGuide(void *h, uint32_t direction, uint16_t ms)
{
    CAMERA
    if (!HAS(c, ST4PORT) || direction > 3) return ERR;
    usleep(ms * 1000u);
    return 0;
}

uint32_t C_GetQHYCCDFWVersion(void *h, uint8_t *buf) { CAMERA buf[0] = c->fw[0]; buf[1] = c->fw[1]; return 0; }

uint32_t GetQHYCCDSDKVersion(uint32_t *year, uint32_t *month, uint32_t *day, uint32_t *subday)
{
    *year = 24; *month = 3; *day = 15; *subday = 0;
    return 0;
}

/* The order is the target slot as a digit. */
uint32_t SendOrder2QHYCCDCFW(void *h, const char *order, int length)
{
    CAMERA
    if (!HAS(c, CFWPORT) || length < 1 || order[0] < '0' || order[0] - '0' >= (int)c->slots) return ERR;
    turn(c);
    c->cfwTarget = order[0] - '0';
    return 0;
}

/* The slot the wheel is at, as a digit. */
uint32_t GetQHYCCDCFWStatus(void *h, char *status)
{
    CAMERA
    if (!HAS(c, CFWPORT)) return ERR;
    turn(c);
    status[0] = '0' + c->cfw;
    status[1] = 0;
    return 0;
}
