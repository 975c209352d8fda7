/* Stand-in for the filter wheel library of 082 (EFW_filter_ASCOM_x64.dll, the name its wrapper imports in a
   64-bit process): the functions that the driver calls, over two wheels kept in a small state (not the hardware).
   Index 0 is wheel ID 3: 5 slots, serial 1a2b3c4d5e6f7081, firmware 3.1.0; index 1 is wheel ID 7: 7 slots, no
   serial number (the call is not supported, the bytes are zero), firmware 3.0.8. EFW_COUNT (0..2, default 2) says
   how many are plugged in: a wheel past it reads as removed and is closed. The wheel turns a slot in 0.25 s, the
   shorter way or, unidirectional, always forward; its position reads -1 while it turns. Calibrating turns it once
   round to slot 0; meanwhile its properties and serial number answer "moving". EFW_HWERR (3, 4 or 5) makes the
   wheels blocked: each turn ends in the error state with that fault, until a calibration starts. */
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum { EFW_SUCCESS, EFW_ERROR_INVALID_INDEX, EFW_ERROR_INVALID_ID, EFW_ERROR_INVALID_VALUE, EFW_ERROR_REMOVED,
       EFW_ERROR_MOVING, EFW_ERROR_ERROR_STATE, EFW_ERROR_GENERAL_ERROR, EFW_ERROR_NOT_SUPPORTED, EFW_ERROR_CLOSED };

typedef struct { int ID; unsigned char name[64]; int slotNum; } EFW_INFO;
typedef struct { unsigned char id[8]; } EFW_ID;

typedef struct {
    int id, slots, open, target, unidirectional, calibrating, fault;
    double arrives;                         /* when the turn under way ends */
    unsigned char serial[8], fw[3];
    char alias[9];
} Wheel;

static Wheel wheels[2] = {
    { 3, 5, 0, 0, 0, 0, 0, 0, { 0x1a, 0x2b, 0x3c, 0x4d, 0x5e, 0x6f, 0x70, 0x81 }, { 3, 1, 0 }, "" },
    { 7, 7, 0, 0, 0, 0, 0, 0, { 0 }, { 3, 0, 8 }, "" },
};
#define SLOT_SECONDS 0.25

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static int attached(void)
{
    const char *n = getenv("EFW_COUNT");
    int count = n ? atoi(n) : 2;
    return count < 0 || count > 2 ? 2 : count;
}

/* The wheel of that ID, with what a call on it meets: unknown, removed (which closes it), or not open. */
static int find(int id, int mustBeOpen, Wheel **out)
{
    for (int i = 0; i < 2; i++) {
        Wheel *w = &wheels[i];
        if (w->id != id) continue;
        *out = w;
        if (i >= attached()) { w->open = 0; return EFW_ERROR_REMOVED; }
        return mustBeOpen && !w->open ? EFW_ERROR_CLOSED : EFW_SUCCESS;
    }
    return EFW_ERROR_INVALID_ID;
}
#define WHEEL(id) Wheel *w; int err = find(id, 1, &w); if (err) return err;

/* Whether the wheel still turns; a turn that has ended leaves a blocked wheel in its error state. */
static int turning(Wheel *w)
{
    if (now() < w->arrives) return 1;
    if (w->arrives) {
        const char *e = getenv("EFW_HWERR");
        w->fault = e ? atoi(e) : 0;
        w->calibrating = 0;
        w->arrives = 0;
    }
    return 0;
}

static void turn(Wheel *w, int target, int slots)
{
    w->target = target;
    w->arrives = now() + slots * SLOT_SECONDS;
}

int EFWGetNum(void) { return attached(); }

int EFWGetID(int index, int *ID)
{
    *ID = index >= 0 && index < attached() ? wheels[index].id : -1;
    return *ID < 0 ? EFW_ERROR_INVALID_INDEX : EFW_SUCCESS;
}

/* Readable while closed: the name is "EFW", or "EFW(alias)" once an alias is set. */
int EFWGetProperty(int ID, EFW_INFO *info)
{
    Wheel *w;
    memset(info, 0, sizeof *info);
    info->ID = ID;
    int err = find(ID, 0, &w);
    if (err) return err;
    strcpy((char *)info->name, w->alias[0] ? "EFW(" : "EFW");
    if (w->alias[0]) { strcat((char *)info->name, w->alias); strcat((char *)info->name, ")"); }
    info->slotNum = w->slots;
    return turning(w) && w->calibrating ? EFW_ERROR_MOVING : EFW_SUCCESS;
}

int EFWOpen(int ID)
{
    Wheel *w;
    int err = find(ID, 0, &w);
    if (!err) w->open = 1;
    return err;
}

int EFWClose(int ID)
{
    Wheel *w;
    int err = find(ID, 0, &w);
    if (!err) w->open = 0;
    return err;
}

int EFWGetPosition(int ID, int *pos)
{
    *pos = -1;
    WHEEL(ID)
    if (turning(w)) return EFW_SUCCESS;
    if (w->fault) return EFW_ERROR_ERROR_STATE;
    *pos = w->target;
    return EFW_SUCCESS;
}

int EFWSetPosition(int ID, int pos)
{
    WHEEL(ID)
    if (turning(w)) return EFW_ERROR_MOVING;
    if (w->fault) return EFW_ERROR_ERROR_STATE;
    if (pos < 0 || pos >= w->slots) return EFW_ERROR_INVALID_VALUE;
    int forward = (pos - w->target + w->slots) % w->slots, back = w->slots - forward;
    turn(w, pos, w->unidirectional || forward <= back ? forward : back);
    return EFW_SUCCESS;
}

int EFWSetDirection(int ID, unsigned char unidirectional)
{
    WHEEL(ID)
    w->unidirectional = unidirectional != 0;
    return EFW_SUCCESS;
}

int EFWCalibrate(int ID)
{
    WHEEL(ID)
    if (turning(w)) return EFW_ERROR_MOVING;
    w->fault = 0;
    w->calibrating = 1;
    turn(w, 0, w->slots);
    return EFW_SUCCESS;
}

int EFWGetHWErrorCode(int ID, int *code)
{
    *code = 0;
    WHEEL(ID)
    turning(w);
    *code = w->fault;
    return EFW_SUCCESS;
}

int EFWGetFirmwareVersion(int ID, unsigned char *major, unsigned char *minor, unsigned char *build)
{
    *major = *minor = *build = 0;
    WHEEL(ID)
    *major = w->fw[0]; *minor = w->fw[1]; *build = w->fw[2];
    return EFW_SUCCESS;
}

int EFWGetSerialNumber(int ID, EFW_ID *sn)
{
    memset(sn, 0, sizeof *sn);
    WHEEL(ID)
    memcpy(sn->id, w->serial, 8);
    if (turning(w) && w->calibrating) return EFW_ERROR_MOVING;
    for (int i = 0; i < 8; i++)
        if (w->serial[i]) return EFW_SUCCESS;
    return EFW_ERROR_NOT_SUPPORTED;
}

/* The alias is up to 8 bytes, ended by the first zero; an empty one clears it. */
int EFWSetID(int ID, EFW_ID alias)
{
    WHEEL(ID)
    memcpy(w->alias, alias.id, 8);
    w->alias[8] = 0;
    return EFW_SUCCESS;
}
