/* Stand-in for the camera library of 075 (ZALDETIACamera2.dll, the name its wrapper ZALDETIACameraDll2 imports):
   the functions that the driver and its setup dialog call, over two cameras kept in a small state (not the
   hardware). Index 0 is camera ID 2, "GARRINIX ZALDETIA410MC Cool": USB3, colour (RGGB), 1936 x 1096, bins 1 to 4
   done in hardware, cooled, with fan, LED, dew heater and GPS, serial 5a1703214c2b9001; it takes snapshots.
   Index 1 is camera ID 5, "GARRINIX ZALDETIA120MM": USB2, mono, 1280 x 960, bins 1 and 2, no serial number; it
   delivers frames by video capture, one per exposure time. ZALDETIA_CAMERA_COUNT (0..2, default 2) says how many
   are attached. A frame is made from the region, binning, image type, gain, offset, white balance and exposure
   time: a gradient of 20 to 1000 electrons per second and pixel across the sensor, summed over the bin, divided
   by the electrons per ADU that the gain gives (gain in 0.1 dB), plus the offset, as 12 bits scaled to 16 (RAW8
   and Y8: the high byte). A snapshot is ready once its exposure time has passed. The cooled sensor runs towards
   its target at 1 degree a second, from 20 degrees. GPS times are stamped on the start and the end line of a
   snapshot: the start line starts exposing at the exposure start plus its line times the rolling interval, the
   end line stops at the exposure end plus its line times that interval; the position comes from ZALDETIA_GPS
   ("longitude,latitude,altitude m,satellites", default 8.6821,50.1109,112.5,9). */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

enum { OK, ERR_NO_CAMERA, ERR_CLOSED, ERR_UNSUPPORTED, ERR_OUT_OF_RANGE, ERR_BUSY, ERR_TIMEOUT, ERR_BUFFER_SIZE };
enum { GAIN, EXPOSURE, GAMMA, WB_R, WB_B, BRIGHTNESS, BANDWIDTH, OVERCLOCK, TEMPERATURE, FLIP, HIGH_SPEED,
       COOLER_POWER, TARGET_TEMP, COOLER_ON, MONO_BIN, FAN, PATTERN, ANTI_DEW, HARDWARE_BIN, LED, GPS_SUPPORT,
       GPS_START_LINE, GPS_END_LINE, ROLLING_INTERVAL, CTRL_END };
enum { RAW8, RAW16, Y8, IMG_END = -1 };
enum { EXP_IDLE, EXP_WORKING, EXP_SUCCESS, EXP_FAILED };

typedef struct {
    char Name[64];
    double PixelSize;
    int32_t CameraID, MaxWidth, MaxHeight, IsColorCam, BayerPattern, SupportedBins[16], SupportedVideoFormat[8];
    int32_t IsCoolerCam, IsUSB3Camera, IsUSB3Host;
    float ElecPerADU;
} Info;
typedef struct { int32_t ControlType, MinValue, MaxValue; } Caps;
typedef struct { unsigned char id[8]; } Id;
typedef struct { int32_t Year, Month, Day, Hour, Minute, Second, Msecond; char Unused[23]; } DateTime;
typedef struct { DateTime Datetime; int32_t Altitude, SatelliteNum; char Unused[18]; } Gps;

typedef struct {
    Info info;
    int limits[CTRL_END][3];        /* minimum, maximum, default; a maximum below the minimum: no such control */
    double epadu;                   /* electrons per ADU at gain 0 */
    unsigned char serial[8];
    Id alias;
    int open, value[CTRL_END], width, height, bin, type, x, y;
    int snap, video, guiding;       /* snapshot status, video capture running, ST4 lines on (a bit a direction) */
    double start, temp, tempAt;     /* exposure or capture start; sensor temperature (tenths) and when worked out */
    struct timespec wall;           /* when the snapshot started, on the clock */
    long delivered;                 /* video frames handed out since the capture started */
} Cam;

static Cam cams[2];
static const double ambient = 200;

/* 10 to the power of g / 200: the gain in 0.1 dB as a factor (a step of 1 is 10^(1/200)). */
static double gainFactor(int g)
{
    double f = 1;
    for (int i = 0; i < g; i++) f *= 1.0115794542598986;
    return f;
}

static int rounded(double v) { return (int)(v < 0 ? v - 0.5 : v + 0.5); }

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static void init(void)
{
    static int done;
    if (done) return;
    done = 1;
    for (int i = 0; i < 2; i++) {
        Cam *c = &cams[i];
        Info *n = &c->info;
        static const int common[][4] = {
            { GAIN, 0, 570, 0 }, { EXPOSURE, 32, 2000000000, 10000 }, { GAMMA, 1, 100, 50 }, { BRIGHTNESS, 0, 80, 10 },
            { BANDWIDTH, 40, 100, 50 }, { TEMPERATURE, -500, 1000, 200 }, { FLIP, 0, 3, 0 }, { HIGH_SPEED, 0, 1, 0 },
            { HARDWARE_BIN, 0, 1, 0 },
        };
        for (int k = 0; k < CTRL_END; k++) c->limits[k][1] = -1;
        for (size_t k = 0; k < sizeof common / sizeof *common; k++)
            memcpy(c->limits[common[k][0]], common[k] + 1, sizeof c->limits[0]);
        n->BayerPattern = 0;                                    /* RG */
        n->SupportedBins[0] = 1; n->SupportedBins[1] = 2;
        n->SupportedVideoFormat[0] = RAW8; n->SupportedVideoFormat[1] = RAW16;
        if (i == 0) {
            strcpy(n->Name, "GARRINIX ZALDETIA410MC Cool");
            n->CameraID = 2; n->MaxWidth = 1936; n->MaxHeight = 1096; n->PixelSize = 2.9;
            n->IsColorCam = n->IsCoolerCam = n->IsUSB3Camera = n->IsUSB3Host = 1;
            n->SupportedBins[2] = 3; n->SupportedBins[3] = 4;
            n->SupportedBins[5] = 1;                            /* after the list: binning in hardware */
            n->SupportedVideoFormat[2] = IMG_END;
            n->ElecPerADU = 3.6f;
            c->epadu = 3.6;
            static const int more[][4] = {
                { WB_R, 1, 99, 52 }, { WB_B, 1, 99, 95 }, { COOLER_POWER, 0, 100, 0 }, { TARGET_TEMP, -40, 30, 0 },
                { COOLER_ON, 0, 1, 0 }, { MONO_BIN, 0, 1, 0 }, { FAN, 128, 255, 255 }, { PATTERN, 0, 1, 0 },
                { ANTI_DEW, 0, 1, 0 }, { LED, 0, 255, 255 }, { GPS_SUPPORT, 0, 1, 1 }, { GPS_START_LINE, 0, 1095, 0 },
                { GPS_END_LINE, 0, 1095, 0 }, { ROLLING_INTERVAL, 0, 1000000, 20 },
            };
            for (size_t k = 0; k < sizeof more / sizeof *more; k++)
                memcpy(c->limits[more[k][0]], more[k] + 1, sizeof c->limits[0]);
            memcpy(c->serial, "\x5a\x17\x03\x21\x4c\x2b\x90\x01", 8);
        } else {
            strcpy(n->Name, "GARRINIX ZALDETIA120MM");
            n->CameraID = 5; n->MaxWidth = 1280; n->MaxHeight = 960; n->PixelSize = 3.75;
            n->SupportedVideoFormat[2] = Y8; n->SupportedVideoFormat[3] = IMG_END;
            c->limits[GAIN][1] = 100; c->limits[BRIGHTNESS][1] = 100; c->limits[TEMPERATURE][2] = 250;
            memcpy(c->limits[OVERCLOCK], (int[]){ 0, 1, 0 }, sizeof c->limits[0]);
            c->epadu = 2.0;
        }
        c->temp = ambient;
    }
}

static int attached(void)
{
    const char *n = getenv("ZALDETIA_CAMERA_COUNT");
    int count = n ? atoi(n) : 2;
    return count < 0 || count > 2 ? 2 : count;
}

static int find(int id, int mustBeOpen, Cam **out)
{
    init();
    for (int i = 0; i < attached(); i++)
        if (cams[i].info.CameraID == id) { *out = &cams[i]; return mustBeOpen && !cams[i].open ? ERR_CLOSED : OK; }
    return ERR_NO_CAMERA;
}
#define CAMERA(id) Cam *c; int err = find(id, 1, &c); if (err) return err;

static int has(Cam *c, int ctrl) { return ctrl >= 0 && ctrl < CTRL_END && c->limits[ctrl][1] >= c->limits[ctrl][0]; }

/* The sensor temperature runs towards the target (cooler on) or the ambient at 10 tenths a second. */
static void cool(Cam *c)
{
    double t = now(), goal = c->value[COOLER_ON] ? c->value[TARGET_TEMP] * 10.0 : c->limits[TEMPERATURE][2];
    double step = (t - c->tempAt) * 10;
    if (goal < ambient - 350) goal = ambient - 350;
    c->temp = c->temp < goal ? (c->temp + step > goal ? goal : c->temp + step) : (c->temp - step < goal ? goal : c->temp - step);
    c->tempAt = t;
}

/* The gain at which one ADU is one electron. */
static int unityGain(Cam *c)
{
    int g = 0;
    while (gainFactor(g + 1) <= c->epadu) g++;
    return g;
}

int ZALDETIAGetNumOfConnectedCameras(void) { init(); return attached(); }

int ZALDETIAGetCameraProperty(Info *info, int index)
{
    init();
    if (index < 0 || index >= attached()) return ERR_NO_CAMERA;
    *info = cams[index].info;
    return OK;
}

int ZALDETIAGetCameraPropertyByID(int id, Info *info)
{
    Cam *c;
    int err = find(id, 0, &c);
    if (!err) *info = c->info;
    return err;
}

int ZALDETIAOpenCamera(int id)
{
    Cam *c;
    int err = find(id, 0, &c);
    if (err || c->open) return err;
    c->open = 1;
    c->temp = c->limits[TEMPERATURE][2];
    c->tempAt = now();
    return OK;
}

/* Every control back to its default, the full sensor in RAW8 at bin 1. */
int ZALDETIAInitCamera(int id)
{
    CAMERA(id)
    for (int k = 0; k < CTRL_END; k++) c->value[k] = c->limits[k][2];
    c->width = c->info.MaxWidth; c->height = c->info.MaxHeight; c->bin = 1; c->type = RAW8; c->x = c->y = 0;
    c->snap = EXP_IDLE; c->video = c->guiding = 0;
    return OK;
}

int ZALDETIACloseCamera(int id)
{
    CAMERA(id)
    c->open = c->video = c->guiding = 0;
    c->snap = EXP_IDLE;
    return OK;
}

int ZALDETIAGetNumOfControls(int id, int32_t *count)
{
    CAMERA(id)
    *count = 0;
    for (int k = 0; k < CTRL_END; k++) *count += has(c, k);
    return OK;
}

int ZALDETIAGetControlCaps(int id, int index, Caps *caps)
{
    CAMERA(id)
    for (int k = 0; k < CTRL_END; k++)
        if (has(c, k) && index-- == 0) {
            *caps = (Caps){ k, c->limits[k][0], c->limits[k][1] };
            return OK;
        }
    return ERR_OUT_OF_RANGE;
}

/* The control's value, 0 where the camera is closed or lacks it. */
int ZALDETIAGetControlValue(int id, int ctrl)
{
    Cam *c;
    if (find(id, 1, &c) || !has(c, ctrl)) return 0;
    cool(c);
    if (ctrl == TEMPERATURE) return rounded(c->temp);
    if (ctrl == COOLER_POWER) return c->value[COOLER_ON] ? rounded((ambient - c->temp) * 100 / 350) : 0;
    return c->value[ctrl];
}

int ZALDETIASetControlValue(int id, int ctrl, int value)
{
    CAMERA(id)
    if (!has(c, ctrl)) return ERR_UNSUPPORTED;
    if (ctrl == TEMPERATURE || ctrl == COOLER_POWER || ctrl == GPS_SUPPORT || ctrl == ROLLING_INTERVAL) return ERR_UNSUPPORTED;
    if (value < c->limits[ctrl][0] || value > c->limits[ctrl][1]) return ERR_OUT_OF_RANGE;
    cool(c);
    c->value[ctrl] = value;
    if (ctrl == EXPOSURE && c->video) { c->start = now(); c->delivered = 0; }   /* frames start anew */
    return OK;
}

/* The region in binned pixels: a width of a multiple of 8 and an even height within the sensor, a bin the camera
   lists, a type it takes; refused while a capture runs. Its start is moved in where the region would pass the edge. */
int ZALDETIASetROIFormat(int id, int width, int height, int bin, int type)
{
    CAMERA(id)
    if (c->video || c->snap == EXP_WORKING) return ERR_BUSY;
    int b = 0, t = 0;
    for (int k = 0; k < 16 && c->info.SupportedBins[k]; k++) b |= c->info.SupportedBins[k] == bin;
    for (int k = 0; k < 8 && c->info.SupportedVideoFormat[k] != IMG_END; k++) t |= c->info.SupportedVideoFormat[k] == type;
    if (!t) return ERR_UNSUPPORTED;
    if (!b || width < 8 || height < 2 || width % 8 || height % 2 || width * bin > c->info.MaxWidth
        || height * bin > c->info.MaxHeight)
        return ERR_OUT_OF_RANGE;
    c->width = width; c->height = height; c->bin = bin; c->type = type;
    if ((c->x + width) * bin > c->info.MaxWidth) c->x = (c->info.MaxWidth / bin - width) & ~3;
    if ((c->y + height) * bin > c->info.MaxHeight) c->y = (c->info.MaxHeight / bin - height) & ~1;
    c->snap = EXP_IDLE;
    return OK;
}

int ZALDETIAGetROIFormat(int id, int32_t *width, int32_t *height, int32_t *bin, int32_t *type)
{
    CAMERA(id)
    *width = c->width; *height = c->height; *bin = c->bin; *type = c->type;
    return OK;
}

/* The start in binned pixels, taken down to a multiple of 4 across and an even row; the region must stay within
   the sensor. */
int ZALDETIASetStartPos(int id, int x, int y)
{
    CAMERA(id)
    x &= ~3; y &= ~1;
    if (x < 0 || y < 0 || (x + c->width) * c->bin > c->info.MaxWidth || (y + c->height) * c->bin > c->info.MaxHeight)
        return ERR_OUT_OF_RANGE;
    c->x = x; c->y = y;
    return OK;
}

int ZALDETIAGetStartPos(int id, int32_t *x, int32_t *y)
{
    CAMERA(id)
    *x = c->x; *y = c->y;
    return OK;
}

/* The frame of the region as it stands, exposed for the control's exposure time. */
static void frame(Cam *c, uint8_t *buf)
{
    int W = c->info.MaxWidth, H = c->info.MaxHeight, b = c->bin, bpp = c->type == RAW16 ? 2 : 1;
    double seconds = c->value[EXPOSURE] / 1e6, epadu = c->epadu / gainFactor(c->value[GAIN]);
    for (int y = 0; y < c->height; y++)
        for (int x = 0; x < c->width; x++) {
            int sx = (c->x + x) * b, sy = (c->y + y) * b;
            double e = (20 + 980.0 * (sx + sy) / (W + H)) * seconds * b * b;
            if (c->info.IsColorCam && sx % 2 == 0 && sy % 2 == 0) e = e * c->value[WB_R] / 50;
            if (c->info.IsColorCam && sx % 2 == 1 && sy % 2 == 1) e = e * c->value[WB_B] / 50;
            double v = (e / epadu + c->value[BRIGHTNESS]) * 16;
            int p = v > 65535 ? 65535 : (int)v;
            uint8_t *o = buf + ((size_t)y * c->width + x) * bpp;
            if (bpp == 2) { o[0] = p & 0xff; o[1] = p >> 8; } else o[0] = p >> 8;
        }
}

static int frameSize(Cam *c) { return c->width * c->height * (c->type == RAW16 ? 2 : 1); }

int ZALDETIAStartExposure(int id, int isDark)
{
    CAMERA(id)
    if (c->video) return ERR_BUSY;
    c->snap = EXP_WORKING;
    c->start = now();
    clock_gettime(CLOCK_REALTIME, &c->wall);
    return OK;
}

int ZALDETIAStopExposure(int id)
{
    CAMERA(id)
    c->snap = EXP_IDLE;
    return OK;
}

int ZALDETIAGetExpStatus(int id, int32_t *status)
{
    CAMERA(id)
    if (c->snap == EXP_WORKING && now() >= c->start + c->value[EXPOSURE] / 1e6) c->snap = EXP_SUCCESS;
    *status = c->snap;
    return OK;
}

int ZALDETIAGetDataAfterExp(int id, uint8_t *buf, int size)
{
    CAMERA(id)
    int32_t status;
    ZALDETIAGetExpStatus(id, &status);
    if (status != EXP_SUCCESS) return ERR_CLOSED;
    if (size != frameSize(c)) return ERR_BUFFER_SIZE;
    frame(c, buf);
    return OK;
}

int ZALDETIAStartVideoCapture(int id)
{
    CAMERA(id)
    c->video = 1;
    c->snap = EXP_IDLE;
    c->start = now();
    c->delivered = 0;
    return OK;
}

int ZALDETIAStopVideoCapture(int id)
{
    CAMERA(id)
    c->video = 0;
    return OK;
}

/* The next frame of the capture, waiting up to wait ms for it (-1: as long as it takes). */
int ZALDETIAGetVideoData(int id, uint8_t *buf, int size, int wait)
{
    CAMERA(id)
    if (!c->video) return ERR_CLOSED;
    if (size != frameSize(c)) return ERR_BUFFER_SIZE;
    double period = c->value[EXPOSURE] / 1e6, due = c->start + (c->delivered + 1) * period, left = due - now();
    if (left > 0) {
        if (wait >= 0 && left > wait / 1000.0) { usleep((useconds_t)wait * 1000); return ERR_TIMEOUT; }
        usleep((useconds_t)(left * 1e6));
    }
    c->delivered = (long)((now() - c->start) / period);
    frame(c, buf);
    return OK;
}

int ZALDETIAPulseGuideOn(int id, int direction)
{
    CAMERA(id)
    if (direction < 0 || direction > 3) return ERR_OUT_OF_RANGE;
    c->guiding |= 1 << direction;
    return OK;
}

int ZALDETIAPulseGuideOff(int id, int direction)
{
    CAMERA(id)
    if (direction < 0 || direction > 3) return ERR_OUT_OF_RANGE;
    c->guiding &= ~(1 << direction);
    return OK;
}

int ZALDETIAGetSerialNumber(int id, Id *sn)
{
    CAMERA(id)
    memcpy(sn->id, c->serial, 8);
    return c->info.IsUSB3Camera ? OK : ERR_UNSUPPORTED;
}

/* The alias kept in the camera (USB3 cameras only), 8 bytes, zero-padded. */
int ZALDETIAGetID(int id, Id *alias)
{
    CAMERA(id)
    if (!c->info.IsUSB3Camera) return ERR_UNSUPPORTED;
    *alias = c->alias;
    return OK;
}

int ZALDETIASetID(int id, Id alias)
{
    CAMERA(id)
    if (!c->info.IsUSB3Camera) return ERR_UNSUPPORTED;
    c->alias = alias;
    return OK;
}

/* Offset at the highest dynamic range, offset at unity gain, gain and offset at the lowest read noise. */
int ZALDETIAGetGainOffset(int id, int32_t *offsetHighestDR, int32_t *offsetUnityGain, int32_t *gainLowestRN,
                          int32_t *offsetLowestRN)
{
    CAMERA(id)
    *offsetHighestDR = 10; *offsetUnityGain = 30; *offsetLowestRN = 50;
    *gainLowestRN = c->limits[GAIN][1] * 11 / 20;
    return OK;
}

/* Offset at low gain, unity gain (where one ADU is one electron), high gain and its offset. */
int ZALDETIAGetLMHGainOffset(int id, int32_t *lowOffset, int32_t *unity, int32_t *highGain, int32_t *highOffset)
{
    CAMERA(id)
    *lowOffset = 10; *unity = unityGain(c); *highOffset = 50;
    *highGain = c->limits[GAIN][1] * 11 / 20;
    return OK;
}

static void stamp(DateTime *d, struct timespec t)
{
    struct tm tm;
    char text[96];
    gmtime_r(&t.tv_sec, &tm);
    *d = (DateTime){ tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_mday, tm.tm_hour, tm.tm_min, tm.tm_sec, (int)(t.tv_nsec / 1000000) };
    snprintf(text, sizeof text, "%04d-%02d-%02dT%02d:%02d:%02d.%03d", d->Year, d->Month, d->Day, d->Hour, d->Minute,
             d->Second, d->Msecond);
    memcpy(d->Unused, text, sizeof d->Unused);
}

static struct timespec later(struct timespec t, double seconds)
{
    long long ns = t.tv_nsec + (long long)(seconds * 1e9 + 0.5);
    t.tv_sec += ns / 1000000000; t.tv_nsec = ns % 1000000000;
    return t;
}

/* The GPS data of the start and end lines of the last snapshot, once it is done. */
int ZALDETIAGPSGetData(int id, Gps *start, Gps *end)
{
    CAMERA(id)
    int32_t status;
    if (!c->value[GPS_SUPPORT]) return ERR_UNSUPPORTED;
    ZALDETIAGetExpStatus(id, &status);
    if (status != EXP_SUCCESS) return ERR_CLOSED;
    double lon = 8.6821, lat = 50.1109, alt = 112.5, line = c->value[ROLLING_INTERVAL] / 1e6;
    int sats = 9;
    const char *g = getenv("ZALDETIA_GPS");
    if (g) sscanf(g, "%lf,%lf,%lf,%d", &lon, &lat, &alt, &sats);
    Gps gps = { .Altitude = rounded(alt * 10), .SatelliteNum = sats };
    char text[32];
    snprintf(text, sizeof text, "%+09.4f,%+08.4f", lon, lat);
    memcpy(gps.Unused, text, sizeof gps.Unused);
    *start = *end = gps;
    stamp(&start->Datetime, later(c->wall, c->value[GPS_START_LINE] * line));
    stamp(&end->Datetime, later(c->wall, c->value[EXPOSURE] / 1e6 + c->value[GPS_END_LINE] * line));
    return OK;
}
