/* Stand-in for the Zaldelio focuser library (OasisFocuser64.dll, the name the focuser wrapper imports in a
   64-bit process): the functions that the wrapper imports, over two focusers kept in a small state (not the
   hardware). Focuser 5 ("Main", serial AF000001) has an external temperature probe, focuser 9 ("Guide",
   AF000002) none. AOFOCUSER_COUNT (0..2, default 2) says how many are attached; AOFOCUSER_SDK_VERSION
   (default "1.0.3") is the library's version: from 1.0.3 on, temperatures are given in hundredths of a
   degree, before it in tenths. A move runs towards its target at 2000 steps a second (4000 at speed 1 and
   up); the heater's power follows the gap between its target and the probe's temperature. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <stdlib.h>
#include <time.h>

enum { AO_SUCCESS, AO_ERROR_INVALID_ID, AO_ERROR_INVALID_PARAMETER, AO_ERROR_INVALID_STATE, AO_ERROR_BUFFER_TOO_SMALL,
       AO_ERROR_COMMUNICATION, AO_ERROR_TIMEOUT, AO_ERROR_BUSY };
/* Config fields, after the mask, in the order of their mask bits (field k has bit 1 << k). */
enum { MAX_STEP, BACKLASH, BACKLASH_DIRECTION, REVERSE_DIRECTION, SPEED, BEEP_ON_MOVE, BEEP_ON_STARTUP, BLUETOOTH,
       STALL_DETECTION, HEATING_TEMPERATURE, HEATING_ON, USB_POWER_CAPACITY, RHC_STEP1, RHC_STEP2, RHC_STEP3,
       RHC_STEP_FACTOR, CONFIG_FIELDS };

typedef struct { uint32_t protocal, hardware, firmware; char built[24]; } Version;
typedef struct { uint32_t mask; int32_t field[CONFIG_FIELDS]; } Config;
typedef struct { int32_t temperatureInt, temperatureExt, temperatureDetection, position, moving, stallDetection,
                 heatingOn, heatingPower, dcPower, reserved[20]; } Status;

typedef struct {
    int id, probe, open, upgrading, from, target;
    double start, stopped;              /* when the move started; when it was halted (0: not halted) */
    char serial[33], friendly[33], bluetooth[33];
    Version version;
    int32_t config[CONFIG_FIELDS];
} Focuser;

static Focuser focusers[2];
static const int32_t defaults[CONFIG_FIELDS] = { 50000, 0, 0, 0, 0, 0, 1, 1, 0, 2500, 0, 1, 10, 100, 1000, 1 };

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static void reset(Focuser *f, int i)
{
    snprintf(f->friendly, sizeof f->friendly, "%s", i ? "Guide" : "Main");
    snprintf(f->bluetooth, sizeof f->bluetooth, "OasisFocuser-%d", f->id);
    memcpy(f->config, defaults, sizeof defaults);
}

static Focuser *find(int id)
{
    static int done;
    if (!done) {
        done = 1;
        for (int i = 0; i < 2; i++) {
            Focuser *f = &focusers[i];
            f->id = i ? 9 : 5;
            f->probe = !i;
            f->from = f->target = 10000;
            snprintf(f->serial, sizeof f->serial, "AF00000%d", i + 1);
            f->version = (Version){ 1, 0x010000, 0x010203, "2024-05-01" };
            reset(f, i);
        }
    }
    for (int i = 0; i < 2; i++) if (focusers[i].id == id) return &focusers[i];
    return NULL;
}
#define FOCUSER(id) Focuser *f = find(id); if (!f) return AO_ERROR_INVALID_ID; if (!f->open) return AO_ERROR_INVALID_STATE;

static const char *sdkVersion(void) { const char *v = getenv("AOFOCUSER_SDK_VERSION"); return v ? v : "1.0.3"; }

/* Where the focuser is now, and whether it still moves. */
static int position(Focuser *f, int *moving)
{
    double t = (f->stopped ? f->stopped : now()) - f->start, rate = f->config[SPEED] ? 4000 : 2000;
    int span = abs(f->target - f->from), done = t * rate >= span;
    *moving = !done && !f->stopped;
    return done ? f->target : f->from + (f->target > f->from ? 1 : -1) * (int)(t * rate);
}

static int moveTo(Focuser *f, int target)
{
    int moving;
    if (target < 0 || target > f->config[MAX_STEP]) return AO_ERROR_INVALID_PARAMETER;
    f->from = position(f, &moving);
    f->target = target;
    f->start = now();
    f->stopped = 0;
    return AO_SUCCESS;
}

static int getText(int id, int which, char *out)
{
    Focuser *f = find(id);
    if (!f) return AO_ERROR_INVALID_ID;
    const char *text = which == 0 ? "OasisFocuser" : which == 1 ? f->serial : which == 2 ? f->friendly : f->bluetooth;
    memset(out, 0, 33);
    strncpy(out, text, 32);
    return AO_SUCCESS;
}

int AOFocuserScan(int32_t *number, int32_t *ids)
{
    const char *n = getenv("AOFOCUSER_COUNT");
    int count = n ? atoi(n) : 2;
    if (count < 0 || count > 2) count = 2;
    find(0);
    for (int i = 0; i < count; i++) ids[i] = focusers[i].id;
    *number = count;
    return AO_SUCCESS;
}

int AOFocuserOpen(int id)
{
    Focuser *f = find(id);
    if (!f) return AO_ERROR_INVALID_ID;
    f->open = 1;
    return AO_SUCCESS;
}

int AOFocuserClose(int id) { FOCUSER(id) f->open = 0; return AO_SUCCESS; }
int AOFocuserGetProductModel(int id, char *model) { return getText(id, 0, model); }
int AOFocuserGetSerialNumber(int id, char *sn) { return getText(id, 1, sn); }
int AOFocuserGetFriendlyName(int id, char *name) { return getText(id, 2, name); }
int AOFocuserGetBluetoothName(int id, char *name) { return getText(id, 3, name); }

int AOFocuserGetVersion(int id, Version *version)
{
    Focuser *f = find(id);
    if (!f) return AO_ERROR_INVALID_ID;
    *version = f->version;
    return AO_SUCCESS;
}

int AOFocuserSetFriendlyName(int id, const char *name) { FOCUSER(id) strncpy(f->friendly, name, 32); return AO_SUCCESS; }
int AOFocuserSetBluetoothName(int id, const char *name) { FOCUSER(id) strncpy(f->bluetooth, name, 32); return AO_SUCCESS; }

int AOFocuserGetConfig(int id, Config *config)
{
    FOCUSER(id)
    config->mask = 0xFFFF;
    memcpy(config->field, f->config, sizeof f->config);
    return AO_SUCCESS;
}

/* Only the fields whose bit is in the mask change. */
int AOFocuserSetConfig(int id, const Config *config)
{
    FOCUSER(id)
    if ((config->mask & 1) && config->field[MAX_STEP] < 1) return AO_ERROR_INVALID_PARAMETER;
    for (int k = 0; k < CONFIG_FIELDS; k++)
        if (config->mask & (1u << k)) f->config[k] = config->field[k];
    return AO_SUCCESS;
}

int AOFocuserGetStatus(int id, Status *status)
{
    FOCUSER(id)
    unsigned major = 0, minor = 0, patch = 0;
    sscanf(sdkVersion(), "%u.%u.%u", &major, &minor, &patch);
    int scale = (major << 24 | minor << 16 | patch << 8) >= 0x01000300 ? 100 : 10;
    memset(status, 0, sizeof *status);
    status->position = position(f, &status->moving);
    status->temperatureInt = 2345 * scale / 100;
    status->temperatureDetection = f->probe;
    status->temperatureExt = f->probe ? 1850 * scale / 100 : INT32_MIN;
    status->heatingOn = f->config[HEATING_ON];
    if (f->config[HEATING_ON] && f->probe && f->config[HEATING_TEMPERATURE] > 1850)
        status->heatingPower = (f->config[HEATING_TEMPERATURE] - 1850) / 10 > 100 ? 100 : (f->config[HEATING_TEMPERATURE] - 1850) / 10;
    status->dcPower = 1200;
    return AO_SUCCESS;
}

int AOFocuserFactoryReset(int id) { FOCUSER(id) reset(f, f - focusers); return AO_SUCCESS; }

int AOFocuserSyncPosition(int id, int position_)
{
    FOCUSER(id)
    int moving;
    position(f, &moving);
    if (moving) return AO_ERROR_BUSY;
    if (position_ < 0 || position_ > f->config[MAX_STEP]) return AO_ERROR_INVALID_PARAMETER;
    f->from = f->target = position_;
    return AO_SUCCESS;
}

int AOFocuserSetZeroPosition(int id) { return AOFocuserSyncPosition(id, 0); }
int AOFocuserMoveTo(int id, int position_) { FOCUSER(id) return moveTo(f, position_); }

int AOFocuserMove(int id, int step)
{
    FOCUSER(id)
    int moving;
    return moveTo(f, position(f, &moving) + step);
}

int AOFocuserStopMove(int id)
{
    FOCUSER(id)
    int moving;
    position(f, &moving);
    if (moving) f->stopped = now();
    return AO_SUCCESS;
}

int AOFocuserClearStall(int id) { FOCUSER(id) return AO_SUCCESS; }
int AOFocuserUpgrade(int id) { FOCUSER(id) f->upgrading = 1; return AO_SUCCESS; }

/* Takes a firmware image only after Upgrade; the firmware version then counts up. */
int AOFocuserFirmwareUpgrade(int id, const uint8_t *data, int len)
{
    FOCUSER(id)
    if (!f->upgrading) return AO_ERROR_INVALID_STATE;
    if (!data || len <= 0) return AO_ERROR_INVALID_PARAMETER;
    f->upgrading = 0;
    f->version.firmware++;
    return AO_SUCCESS;
}

int AOFocuserGetSDKVersion(char *version) { snprintf(version, 32, "%s", sdkVersion()); return AO_SUCCESS; }
