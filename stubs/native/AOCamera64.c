/* Stand-in for the Zaldelio camera library (AOCamera64.dll, the name the camera wrapper imports in a 64-bit
   process): the functions that the wrapper imports, over two cameras kept in a small state (not the hardware).
   Camera 11 is a cooled monochrome 640 x 480 with binning up to 4 and two readout modes; camera 12 an
   uncooled colour 320 x 240 with binning up to 2. AOCAMERA_COUNT (0..2, default 2) says how many are attached.
   A capture makes its frame from the region, binning, flip, gain, offset and exposure time: a gradient of
   100 to 1000 electrons per second and pixel across the sensor, divided by the electrons per ADU that the
   gain gives, scaled from the bit depth to 16 bits (RAW8: the high byte). The frame is ready once the
   exposure time has passed. The sensor of the cooled camera runs towards its target at 1 degree a second. */
#include <stdint.h>
#include <string.h>
#include <stdlib.h>
#include <time.h>
#include <unistd.h>

enum { AO_SUCCESS, AO_ERROR_INVALID_ID, AO_ERROR_INVALID_PARAMETER, AO_ERROR_INVALID_STATE,
       AO_ERROR_BUFFER_TOO_SMALL, AO_ERROR_COMMUNICATION, AO_ERROR_TIMEOUT, AO_ERROR_BUSY,
       AO_ERROR_NULL_POINTER, AO_ERROR_OUT_OF_RESOURCE, AO_ERROR_NOT_IMPLEMENTED };
enum { GAIN, EXPOSURE, OFFSET, USB_SPEED, MONO_BIN, WB_R, WB_B, AUTO_WB, GAMMA, FLIP, EGAIN, BITDEPTH, FAN,
       WARM, COOLER, POWER, TARGET_TEMP, TEMP, AMBIENT_TEMP, AMBIENT_HUMIDITY, AUTO_GAIN, AUTO_EXPOSURE,
       MAX_GAIN, MAX_EXPOSURE, TARGET_BRIGHTNESS, CTRL_END };
enum { RAW8, RAW16, RGB24 };
enum { STATUS_CLOSED, STATUS_IDLE, STATUS_EXPOSING };

typedef struct {
    int32_t id; char device[256], name[32], sensorName[32], friendlyName[32];
    int32_t maxWidth, maxHeight, unityGain, fullWell, numOfReadoutMode, cameraType, bayerPattern;
    int32_t binnings[8], pixelFormats[8], mono, usb3, st4;
    float pixelSize, sensorWidth, sensorHeight, sensorDiagonal, backFocus;
    char fpgaVersion[32], firmwareVersion[32], serialNumber[32], reserved[128];
} Info;
typedef struct { char name[32], description[128]; int32_t maxWidth, maxHeight, unityGain, fullWell; char reserved[64]; } ReadoutMode;
typedef struct { int32_t id, type; char name[32], description[128]; int32_t minimum, maximum, idefault, valid, readonly_; char reserved[64]; } Ctrl;
typedef struct { int32_t left, top, width, height, pixelFormat, binning; char reserved[64]; } Format;
typedef struct { uint32_t sequence, sec, usec; char reserved[64]; } FrameHeader;

typedef struct {
    Info info;
    const char *modes[2];
    int cooled, open, mode, capturing, snapshot, value[CTRL_END];
    Format format;
    double start, temp, tempAt;     /* capture start; sensor temperature (tenths) and when it was worked out */
    uint32_t sequence;
} Cam;

static Cam cams[2];
static const double ambient = 200;  /* tenths of a degree */

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static void init(void)
{
    static int done;
    if (done) return;
    done = 1;
    for (int i = 0; i < 2; i++) {
        Cam *c = &cams[i];
        Info *n = &c->info;
        c->cooled = i == 0;
        n->id = 11 + i;
        strcpy(n->device, i ? "usb:2-1" : "usb:1-1");
        strcpy(n->name, i ? "AOCAM-C" : "AOCAM-M");
        strcpy(n->sensorName, i ? "COLOUR-B" : "MONO-A");
        strcpy(n->friendlyName, i ? "Guide" : "Main");
        n->maxWidth = i ? 320 : 640;
        n->maxHeight = i ? 240 : 480;
        n->unityGain = 100;
        n->fullWell = 20000;
        n->numOfReadoutMode = i ? 1 : 2;
        n->cameraType = i ? 0 : 2;
        n->bayerPattern = i ? 1 : 0x80;                 /* GBRG, or none */
        for (int b = 0; b < (i ? 2 : 4); b++) n->binnings[b] = 1;
        n->pixelFormats[RAW8] = n->pixelFormats[RAW16] = 1;
        n->mono = !i; n->usb3 = 1; n->st4 = !i;
        n->pixelSize = i ? 2.9f : 3.76f;
        n->sensorWidth = n->maxWidth * n->pixelSize / 1000;
        n->sensorHeight = n->maxHeight * n->pixelSize / 1000;
        n->backFocus = 17.5f;
        strcpy(n->fpgaVersion, "1.0.0");
        strcpy(n->firmwareVersion, "1.2.0");
        strcpy(n->serialNumber, i ? "C0000002" : "M0000001");
        c->modes[0] = "Normal";
        c->modes[1] = "Low noise";
        c->temp = ambient;
    }
}

static Cam *find(int id)
{
    init();
    for (int i = 0; i < 2; i++) if (cams[i].info.id == id) return &cams[i];
    return NULL;
}
#define CAMERA(id) Cam *c = find(id); if (!c) return AO_ERROR_INVALID_ID; if (!c->open) return AO_ERROR_INVALID_STATE;

/* The limits of a control on this camera: minimum, maximum, default, valid, read-only. */
static void limits(Cam *c, int id, int *mn, int *mx, int *def, int *valid, int *ro)
{
    static const int table[CTRL_END][3] = {
        [GAIN] = {0, 400, 100}, [EXPOSURE] = {32, 2000000000, 10000}, [OFFSET] = {0, 255, 10},
        [USB_SPEED] = {35, 100, 100}, [MONO_BIN] = {0, 1, 0}, [WB_R] = {0, 100, 50}, [WB_B] = {0, 100, 50},
        [AUTO_WB] = {0, 1, 0}, [GAMMA] = {0, 100, 50}, [FLIP] = {0, 3, 0}, [EGAIN] = {0, 100000, 0},
        [BITDEPTH] = {8, 16, 12}, [FAN] = {0, 1, 1}, [WARM] = {0, 1, 0}, [COOLER] = {0, 1, 0},
        [POWER] = {0, 100, 0}, [TARGET_TEMP] = {-400, 300, 0}, [TEMP] = {-500, 800, 200},
    };
    int colour = !c->info.mono;
    *mn = table[id][0]; *mx = table[id][1]; *def = table[id][2];
    *ro = id == EGAIN || id == BITDEPTH || id == POWER || id == TEMP;
    *valid = id <= EGAIN || id == BITDEPTH || id == TEMP;
    if (id == MONO_BIN || id == WB_R || id == WB_B || id == AUTO_WB) *valid = colour;
    if (id == FAN || id == WARM || id == COOLER || id == POWER || id == TARGET_TEMP) *valid = c->cooled;
}

/* The sensor temperature runs towards the target (cooler on) or the ambient at 10 tenths a second. */
static void cool(Cam *c)
{
    double t = now(), goal = c->value[COOLER] ? c->value[TARGET_TEMP] : ambient, step = (t - c->tempAt) * 10;
    if (goal < ambient - 350) goal = ambient - 350;
    c->temp = c->temp < goal ? (c->temp + step > goal ? goal : c->temp + step) : (c->temp - step < goal ? goal : c->temp - step);
    c->tempAt = t;
}

int AOCameraScan(int32_t *number, int32_t *ids)
{
    init();
    const char *n = getenv("AOCAMERA_COUNT");
    int count = n ? atoi(n) : 2;
    if (count < 0 || count > 2) count = 2;
    for (int i = 0; i < count; i++) ids[i] = cams[i].info.id;
    *number = count;
    return AO_SUCCESS;
}

int AOCameraGetInfo(int id, Info *info)
{
    Cam *c = find(id);
    if (!c) return AO_ERROR_INVALID_ID;
    *info = c->info;
    return AO_SUCCESS;
}

int AOCameraOpen(int id)
{
    Cam *c = find(id);
    if (!c) return AO_ERROR_INVALID_ID;
    if (c->open) return AO_SUCCESS;
    int mn, mx, valid, ro;
    for (int i = 0; i < CTRL_END; i++) limits(c, i, &mn, &mx, &c->value[i], &valid, &ro);
    c->format = (Format){ 0, 0, c->info.maxWidth, c->info.maxHeight, RAW16, 1 };
    c->mode = c->capturing = 0;
    c->temp = ambient;
    c->tempAt = now();
    c->open = 1;
    return AO_SUCCESS;
}

int AOCameraClose(int id)
{
    CAMERA(id)
    c->open = c->capturing = 0;
    return AO_SUCCESS;
}

int AOCameraQueryCtrl(int id, Ctrl *ctrl)
{
    CAMERA(id)
    int i = ctrl->id;
    if (i < 0 || i >= CTRL_END) return AO_ERROR_INVALID_PARAMETER;
    limits(c, i, &ctrl->minimum, &ctrl->maximum, &ctrl->idefault, &ctrl->valid, &ctrl->readonly_);
    ctrl->type = (i == MONO_BIN || i == AUTO_WB || i == FAN || i == WARM || i == COOLER) ? 1 : 0;
    return AO_SUCCESS;
}

int AOCameraGetCtrl(int id, int ctrl, int32_t *value)
{
    CAMERA(id)
    int mn, mx, def, valid, ro;
    if (ctrl < 0 || ctrl >= CTRL_END) return AO_ERROR_INVALID_PARAMETER;
    limits(c, ctrl, &mn, &mx, &def, &valid, &ro);
    if (!valid) return AO_ERROR_NOT_IMPLEMENTED;
    cool(c);
    switch (ctrl) {
    case EGAIN: *value = 4000 * 100 / (100 + c->value[GAIN]); break;     /* e-/ADU x 1000: 4.0 at gain 0 */
    case TEMP: *value = (int)(c->temp < 0 ? c->temp - 0.5 : c->temp + 0.5); break;
    case POWER: *value = c->value[COOLER] ? (int)((ambient - c->temp) * 100 / 350) : 0; break;
    default: *value = c->value[ctrl];
    }
    return AO_SUCCESS;
}

int AOCameraSetCtrl(int id, int ctrl, int32_t value)
{
    CAMERA(id)
    int mn, mx, def, valid, ro;
    if (ctrl < 0 || ctrl >= CTRL_END) return AO_ERROR_INVALID_PARAMETER;
    limits(c, ctrl, &mn, &mx, &def, &valid, &ro);
    if (!valid || ro) return AO_ERROR_NOT_IMPLEMENTED;
    if (value < mn || value > mx) return AO_ERROR_INVALID_PARAMETER;
    cool(c);
    c->value[ctrl] = value;
    return AO_SUCCESS;
}

int AOCameraQueryReadoutMode(int id, ReadoutMode *mode, int index)
{
    CAMERA(id)
    if (index < 0 || index >= c->info.numOfReadoutMode) return AO_ERROR_INVALID_PARAMETER;
    memset(mode, 0, sizeof *mode);
    strcpy(mode->name, c->modes[index]);
    mode->maxWidth = c->info.maxWidth;
    mode->maxHeight = c->info.maxHeight;
    mode->unityGain = c->info.unityGain;
    mode->fullWell = c->info.fullWell;
    return AO_SUCCESS;
}

int AOCameraGetReadoutMode(int id, int32_t *index) { CAMERA(id) *index = c->mode; return AO_SUCCESS; }

int AOCameraSetReadoutMode(int id, int index)
{
    CAMERA(id)
    if (index < 0 || index >= c->info.numOfReadoutMode) return AO_ERROR_INVALID_PARAMETER;
    c->mode = index;
    return AO_SUCCESS;
}

/* The region is in binned pixels: it is cut to the sensor, the width to a multiple of 8, the height to an even number. */
int AOCameraSetFormat(int id, Format *f)
{
    CAMERA(id)
    if (c->capturing) return AO_ERROR_BUSY;
    int w = c->info.maxWidth / (f->binning ? f->binning : 1), h = c->info.maxHeight / (f->binning ? f->binning : 1);
    if (f->binning < 1 || f->binning > 8 || !c->info.binnings[f->binning - 1] || f->pixelFormat < 0 || f->pixelFormat > 7
        || !c->info.pixelFormats[f->pixelFormat] || f->left < 0 || f->top < 0 || f->left >= w || f->top >= h || f->width < 1 || f->height < 1)
        return AO_ERROR_INVALID_PARAMETER;
    Format n = *f;
    if (n.width > w - n.left) n.width = w - n.left;
    if (n.height > h - n.top) n.height = h - n.top;
    n.width &= ~7;
    n.height &= ~1;
    if (n.width < 8 || n.height < 2) return AO_ERROR_INVALID_PARAMETER;
    c->format = n;
    return AO_SUCCESS;
}

int AOCameraGetFormat(int id, Format *f) { CAMERA(id) *f = c->format; return AO_SUCCESS; }

int AOCameraStartCapture(int id, int snapshot)
{
    CAMERA(id)
    if (c->capturing) return AO_ERROR_BUSY;
    c->capturing = 1;
    c->snapshot = snapshot;
    c->start = now();
    return AO_SUCCESS;
}

int AOCameraStopCapture(int id) { CAMERA(id) c->capturing = 0; return AO_SUCCESS; }

int AOCameraGetStatus(int id, int32_t *status)
{
    Cam *c = find(id);
    if (!c) return AO_ERROR_INVALID_ID;
    *status = !c->open ? STATUS_CLOSED : c->capturing ? STATUS_EXPOSING : STATUS_IDLE;
    return AO_SUCCESS;
}

/* Waits up to ms for the exposure to end, then makes the frame. */
int AOCameraGetFrame(int id, FrameHeader *header, uint8_t *buf, int len, uint32_t ms)
{
    CAMERA(id)
    if (!c->capturing) return AO_ERROR_INVALID_STATE;
    double left = c->start + c->value[EXPOSURE] / 1e6 - now();
    if (left > ms / 1000.0) { usleep(ms * 1000); return AO_ERROR_TIMEOUT; }
    if (left > 0) usleep((useconds_t)(left * 1e6));
    Format *f = &c->format;
    int bpp = f->pixelFormat == RAW8 ? 1 : f->pixelFormat == RAW16 ? 2 : 3;
    if (len < f->width * f->height * bpp) return AO_ERROR_BUFFER_TOO_SMALL;
    int W = c->info.maxWidth, H = c->info.maxHeight, b = f->binning, flip = c->value[FLIP];
    double eperadu = 4.0 * 100 / (100 + c->value[GAIN]), seconds = c->value[EXPOSURE] / 1e6;
    for (int y = 0; y < f->height; y++)
        for (int x = 0; x < f->width; x++) {
            int sx = (f->left + x) * b, sy = (f->top + y) * b;
            if (flip & 1) sx = W - 1 - sx;
            if (flip & 2) sy = H - 1 - sy;
            double electrons = (100 + 900.0 * (sx + sy) / (W + H)) * seconds * b * b;
            double v = (electrons / eperadu + c->value[OFFSET]) * (1 << (16 - c->value[BITDEPTH]));
            int p = v > 65535 ? 65535 : (int)v;
            uint8_t *o = buf + (y * f->width + x) * bpp;
            if (bpp == 2) { o[0] = p & 0xff; o[1] = p >> 8; }
            else memset(o, p >> 8, bpp);
        }
    struct timespec t;
    clock_gettime(CLOCK_REALTIME, &t);
    header->sequence = ++c->sequence;
    header->sec = t.tv_sec;
    header->usec = t.tv_nsec / 1000;
    if (c->snapshot) c->capturing = 0; else c->start = now();
    return AO_SUCCESS;
}

int AOCameraGuide(int id, int dir, int duration)
{
    CAMERA(id)
    if (!c->info.st4) return AO_ERROR_NOT_IMPLEMENTED;
    if (dir < 0 || dir > 3 || duration < 0) return AO_ERROR_INVALID_PARAMETER;
    usleep(duration * 1000);
    return AO_SUCCESS;
}

int AOCameraGetFriendlyName(int id, char *name)
{
    Cam *c = find(id);
    if (!c) return AO_ERROR_INVALID_ID;
    memcpy(name, c->info.friendlyName, 32);
    return AO_SUCCESS;
}

int AOCameraSetFriendlyName(int id, const char *name)
{
    Cam *c = find(id);
    if (!c) return AO_ERROR_INVALID_ID;
    strncpy(c->info.friendlyName, name, 32);
    return AO_SUCCESS;
}

int AOCameraGetSDKVersion(char *version) { strcpy(version, "1.3.0"); return AO_SUCCESS; }
