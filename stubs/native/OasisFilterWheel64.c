/* Stand-in for the Zaldelio filter wheel library (OasisFilterWheel64.dll, the name the filter wheel wrapper
   imports in a 64-bit process): the functions that the wrapper imports, over two wheels kept in a small state
   (not the hardware): wheel 3 with 7 slots, wheel 4 with 5. Slots count from 1. A move takes 0.3 s a slot
   (half at high speed, half again in turbo); a calibration takes the wheel round to slot 1 (quick 0.5 s,
   complete 1 s, benchmark 1.5 s) and measures its sensor thresholds, which shift with the temperature. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

enum { AO_SUCCESS, AO_ERROR_INVALID_ID, AO_ERROR_INVALID_PARAMETER, AO_ERROR_INVALID_STATE, AO_ERROR_BUFFER_TOO_SMALL,
       AO_ERROR_COMMUNICATION, AO_ERROR_TIMEOUT, AO_ERROR_BUSY };
enum { STATUS_IDLE, STATUS_MOVING, STATUS_CALIBRATING, STATUS_BENCHMARKING };
enum { SPEED, AUTORUN, BLUETOOTH, TURBO, CONFIG_FIELDS };

typedef struct { uint32_t protocal, hardware, firmware; char built[24]; } Version;
typedef struct { uint32_t mask; int32_t field[CONFIG_FIELDS]; } Config;
typedef struct { int32_t temperature, filterStatus, filterPosition; } Status;
typedef struct { int32_t index, active, temperature, low[4], high[4]; } CalibrateData;

typedef struct {
    int id, slots, open, upgrading, position, busy;    /* busy: the STATUS_* of what runs until `until` */
    double until;
    char serial[33], friendly[33], bluetooth[33], slotName[8][17];
    int32_t config[CONFIG_FIELDS], offset[8], color[8];
    Version version;
    CalibrateData calibration;
} Wheel;

static Wheel wheels[2];

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static void reset(Wheel *w)
{
    w->friendly[0] = 0;
    snprintf(w->bluetooth, sizeof w->bluetooth, "OasisFilterWheel-%d", w->id);
    for (int i = 0; i < 8; i++) {
        snprintf(w->slotName[i], 17, "Slot%d", i + 1);
        w->offset[i] = w->color[i] = 0;
    }
    w->config[SPEED] = 1; w->config[AUTORUN] = 1; w->config[BLUETOOTH] = 1; w->config[TURBO] = 0;
    memset(&w->calibration, 0, sizeof w->calibration);
}

static Wheel *find(int id)
{
    static int done;
    if (!done) {
        done = 1;
        for (int i = 0; i < 2; i++) {
            Wheel *w = &wheels[i];
            w->id = 3 + i;
            w->slots = i ? 5 : 7;
            w->position = 1;
            snprintf(w->serial, sizeof w->serial, "FW00000%d", i + 1);
            w->version = (Version){ 1, 0x010000, 0x010100, "2024-05-01" };
            reset(w);
        }
    }
    for (int i = 0; i < 2; i++) if (wheels[i].id == id) return &wheels[i];
    return NULL;
}
#define WHEEL(id) Wheel *w = find(id); if (!w) return AO_ERROR_INVALID_ID; if (!w->open) return AO_ERROR_INVALID_STATE;

static int idle(Wheel *w) { if (w->busy && now() >= w->until) w->busy = STATUS_IDLE; return w->busy == STATUS_IDLE; }
static int temperature(void) { return 21; }

static int getText(int id, const char *which, char *out, int size)
{
    Wheel *w = find(id);
    if (!w) return AO_ERROR_INVALID_ID;
    const char *text = !strcmp(which, "model") ? "OasisFilterWheel" : !strcmp(which, "sn") ? w->serial
                     : !strcmp(which, "name") ? w->friendly : w->bluetooth;
    memset(out, 0, size + 1);
    strncpy(out, text, size);
    return AO_SUCCESS;
}

int OFWScan(int32_t *number, int32_t *ids)
{
    find(0);
    for (int i = 0; i < 2; i++) ids[i] = wheels[i].id;
    *number = 2;
    return AO_SUCCESS;
}

int OFWOpen(int id) { Wheel *w = find(id); if (!w) return AO_ERROR_INVALID_ID; w->open = 1; return AO_SUCCESS; }
int OFWClose(int id) { WHEEL(id) w->open = 0; return AO_SUCCESS; }
int OFWGetProductModel(int id, char *model) { return getText(id, "model", model, 32); }
int OFWGetSerialNumber(int id, char *sn) { return getText(id, "sn", sn, 32); }
int OFWGetFriendlyName(int id, char *name) { return getText(id, "name", name, 32); }
int OFWGetBluetoothName(int id, char *name) { return getText(id, "bt", name, 32); }
int OFWSetFriendlyName(int id, const char *name) { WHEEL(id) strncpy(w->friendly, name, 32); return AO_SUCCESS; }
int OFWSetBluetoothName(int id, const char *name) { WHEEL(id) strncpy(w->bluetooth, name, 32); return AO_SUCCESS; }

int OFWGetVersion(int id, Version *version)
{
    Wheel *w = find(id);
    if (!w) return AO_ERROR_INVALID_ID;
    *version = w->version;
    return AO_SUCCESS;
}

int OFWGetSlotNum(int id, int32_t *num)
{
    Wheel *w = find(id);
    if (!w) return AO_ERROR_INVALID_ID;
    *num = w->slots;
    return AO_SUCCESS;
}

int OFWGetConfig(int id, Config *config)
{
    WHEEL(id)
    config->mask = 0xffffffff;
    memcpy(config->field, w->config, sizeof w->config);
    return AO_SUCCESS;
}

/* Only the fields whose bit is in the mask change; each is 0 or 1. */
int OFWSetConfig(int id, const Config *config)
{
    WHEEL(id)
    for (int k = 0; k < CONFIG_FIELDS; k++)
        if ((config->mask & (1u << k)) && (config->field[k] < 0 || config->field[k] > 1)) return AO_ERROR_INVALID_PARAMETER;
    for (int k = 0; k < CONFIG_FIELDS; k++)
        if (config->mask & (1u << k)) w->config[k] = config->field[k];
    return AO_SUCCESS;
}

int OFWGetStatus(int id, Status *status)
{
    WHEEL(id)
    idle(w);
    status->temperature = temperature();
    status->filterStatus = w->busy;
    status->filterPosition = w->position;
    return AO_SUCCESS;
}

int OFWFactoryReset(int id) { WHEEL(id) if (!idle(w)) return AO_ERROR_BUSY; reset(w); return AO_SUCCESS; }

int OFWGetSlotName(int id, int slot, char *name)
{
    WHEEL(id)
    if (slot < 1 || slot > w->slots) return AO_ERROR_INVALID_PARAMETER;
    memset(name, 0, 17);
    strncpy(name, w->slotName[slot - 1], 16);
    return AO_SUCCESS;
}

int OFWSetSlotName(int id, int slot, const char *name)
{
    WHEEL(id)
    if (slot < 1 || slot > w->slots) return AO_ERROR_INVALID_PARAMETER;
    strncpy(w->slotName[slot - 1], name, 16);
    return AO_SUCCESS;
}

/* Focus offsets and colours: num values, one a slot from slot 1. */
static int values(int id, int num, int32_t *data, int colours, int set)
{
    WHEEL(id)
    if (num < 1 || num > w->slots || !data) return AO_ERROR_INVALID_PARAMETER;
    int32_t *store = colours ? w->color : w->offset;
    memcpy(set ? store : data, set ? data : store, num * sizeof *data);
    return AO_SUCCESS;
}
int OFWGetFocusOffset(int id, int num, int32_t *offset) { return values(id, num, offset, 0, 0); }
int OFWSetFocusOffset(int id, int num, const int32_t *offset) { return values(id, num, (int32_t *)offset, 0, 1); }
int OFWGetColor(int id, int num, int32_t *color) { return values(id, num, color, 1, 0); }
int OFWSetColor(int id, int num, const int32_t *color) { return values(id, num, (int32_t *)color, 1, 1); }

int OFWSetPosition(int id, int position)
{
    WHEEL(id)
    if (position < 1 || position > w->slots) return AO_ERROR_INVALID_PARAMETER;
    if (!idle(w)) return AO_ERROR_BUSY;
    int span = position > w->position ? position - w->position : w->position - position;
    double perSlot = 0.3 / (w->config[SPEED] ? 2 : 1) / (w->config[TURBO] ? 2 : 1);
    w->busy = span ? STATUS_MOVING : STATUS_IDLE;
    w->until = now() + span * perSlot;
    w->position = position;
    return AO_SUCCESS;
}

int OFWCalibrate(int id, int mode)
{
    WHEEL(id)
    if (mode < 0 || mode > 2) return AO_ERROR_INVALID_PARAMETER;
    if (!idle(w)) return AO_ERROR_BUSY;
    w->busy = mode == 2 ? STATUS_BENCHMARKING : STATUS_CALIBRATING;
    w->until = now() + 0.5 * (mode + 1);
    w->position = 1;
    CalibrateData *c = &w->calibration;
    c->index = 1;
    c->active = 1;
    c->temperature = temperature();
    for (int i = 0; i < 4; i++) {
        c->low[i] = 1000 + 100 * i - 2 * c->temperature;
        c->high[i] = c->low[i] + 400;
    }
    return AO_SUCCESS;
}

int OFWGetCalibrateData(int id, CalibrateData *calibrate)
{
    WHEEL(id)
    if (!idle(w)) return AO_ERROR_BUSY;
    *calibrate = w->calibration;
    return AO_SUCCESS;
}

int OFWUpgrade(int id) { WHEEL(id) w->upgrading = 1; return AO_SUCCESS; }

/* Takes a firmware image only after Upgrade; the firmware version then counts up. */
int OFWFirmwareUpgrade(int id, const uint8_t *data, int len)
{
    WHEEL(id)
    if (!w->upgrading) return AO_ERROR_INVALID_STATE;
    if (!data || len <= 0) return AO_ERROR_INVALID_PARAMETER;
    w->upgrading = 0;
    w->version.firmware++;
    return AO_SUCCESS;
}

int OFWGetSDKVersion(char *version) { snprintf(version, 32, "%s", "1.1.2"); return AO_SUCCESS; }
