/* Stand-in for the focuser library of 081 (EAF_focuser_ASCOM_x64.dll, the name its wrapper imports in a 64-bit
   process): the functions that the wrapper calls, over two focusers kept in a small state (not the hardware).
   Index 0 is focuser ID 0 (firmware 3.3.6, serial EAF00001, at 21.5 degrees), index 1 is focuser ID 2
   (firmware 3.0.9, serial EAF00002, at -3.5 degrees); both start at step 10000 of 60000. EAF_COUNT (0..2,
   default 2) says how many are plugged in, or names a file (a path from /) that holds that number, so that a
   running driver can see a focuser unplugged and plugged back: a focuser past the count reads as removed and
   is closed. A move runs towards its target at 2000 steps a second. */
#include <stdlib.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

enum { EAF_SUCCESS, EAF_ERROR_INVALID_INDEX, EAF_ERROR_INVALID_ID, EAF_ERROR_INVALID_VALUE, EAF_ERROR_REMOVED,
       EAF_ERROR_MOVING, EAF_ERROR_ERROR_STATE, EAF_ERROR_GENERAL_ERROR, EAF_ERROR_NOT_SUPPORTED, EAF_ERROR_CLOSED };

typedef struct { int ID; unsigned char name[64]; int MaxStep, MaxSpeed; } EAF_INFO;
typedef struct { unsigned char id[8]; } EAF_ID;

typedef struct {
    int id, open, from, target, maxStep, backlash;
    unsigned char reverse, beep, fw[3];
    double start, stopped;                  /* when the move started; when it was stopped (0: not stopped) */
    char alias[9], serial[9];
    float temp;
} Focuser;

static Focuser focusers[2] = {
    { 0, 0, 10000, 10000, 60000, 0, 0, 1, { 3, 3, 6 }, 0, 0, "", "EAF00001", 21.5f },
    { 2, 0, 10000, 10000, 60000, 0, 0, 1, { 3, 0, 9 }, 0, 0, "", "EAF00002", -3.5f },
};
enum { RATE = 2000 };

static double now(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }

static int attached(void)
{
    const char *n = getenv("EAF_COUNT");
    char text[16] = "";
    FILE *file = n && n[0] == '/' ? fopen(n, "r") : NULL;
    if (file) {
        n = fgets(text, sizeof text, file);
        fclose(file);
    }
    int count = n ? atoi(n) : 2;
    return count < 0 || count > 2 ? 2 : count;
}

/* The focuser of that ID, with what a call on it meets: unknown, removed (which closes it), or not open. */
static int find(int id, int mustBeOpen, Focuser **out)
{
    for (int i = 0; i < 2; i++) {
        Focuser *f = &focusers[i];
        if (f->id != id) continue;
        *out = f;
        if (i >= attached()) { f->open = 0; return EAF_ERROR_REMOVED; }
        return mustBeOpen && !f->open ? EAF_ERROR_CLOSED : EAF_SUCCESS;
    }
    return EAF_ERROR_INVALID_ID;
}
#define FOCUSER(id) Focuser *f; int err = find(id, 1, &f); if (err) return err;

/* Where the focuser is now, and whether it still moves. */
static int position(Focuser *f, int *moving)
{
    double t = (f->stopped ? f->stopped : now()) - f->start;
    int span = abs(f->target - f->from), done = t * RATE >= span;
    *moving = !done && !f->stopped;
    return done ? f->target : f->from + (f->target > f->from ? 1 : -1) * (int)(t * RATE);
}

int EAFGetNum(void) { return attached(); }

int EAFGetID(int index, int *id)
{
    if (index < 0 || index >= attached()) return EAF_ERROR_INVALID_INDEX;
    *id = focusers[index].id;
    return EAF_SUCCESS;
}

/* Readable while closed: the name is "EAF", or "EAF(alias)" once an alias is set. */
int EAFGetProperty(int id, EAF_INFO *info)
{
    Focuser *f;
    int err = find(id, 0, &f);
    if (err) return err;
    memset(info, 0, sizeof *info);
    info->ID = f->id;
    snprintf((char *)info->name, sizeof info->name, f->alias[0] ? "EAF(%s)" : "EAF", f->alias);
    info->MaxStep = f->maxStep;
    info->MaxSpeed = RATE;
    return EAF_SUCCESS;
}

int EAFOpen(int id)
{
    Focuser *f;
    int err = find(id, 0, &f);
    if (!err) f->open = 1;
    return err;
}

int EAFClose(int id)
{
    Focuser *f;
    int err = find(id, 0, &f);
    if (!err) f->open = 0;
    return err;
}

int EAFIsMoving(int id, unsigned char *moving, unsigned char *handControl)
{
    FOCUSER(id)
    int m;
    position(f, &m);
    *moving = (unsigned char)m;
    *handControl = 0;                       /* no hand controller is attached */
    return EAF_SUCCESS;
}

int EAFGetPosition(int id, int *step)
{
    FOCUSER(id)
    int m;
    *step = position(f, &m);
    return EAF_SUCCESS;
}

int EAFMove(int id, int step)
{
    FOCUSER(id)
    int m;
    if (step < 0 || step > f->maxStep) return EAF_ERROR_INVALID_VALUE;
    f->from = position(f, &m);
    f->target = step;
    f->start = now();
    f->stopped = 0;
    return EAF_SUCCESS;
}

int EAFStop(int id)
{
    FOCUSER(id)
    int m;
    position(f, &m);
    if (m) f->stopped = now();
    return EAF_SUCCESS;
}

/* The focuser takes its current place as the given step. */
int EAFResetPostion(int id, int step)
{
    FOCUSER(id)
    int m;
    position(f, &m);
    if (m) return EAF_ERROR_MOVING;
    if (step < 0 || step > f->maxStep) return EAF_ERROR_INVALID_VALUE;
    f->from = f->target = step;
    f->stopped = 0;
    return EAF_SUCCESS;
}

int EAFGetTemp(int id, float *temp) { FOCUSER(id) *temp = f->temp; return EAF_SUCCESS; }
int EAFSetBeep(int id, unsigned char on) { FOCUSER(id) f->beep = on; return EAF_SUCCESS; }
int EAFGetBeep(int id, unsigned char *on) { FOCUSER(id) *on = f->beep; return EAF_SUCCESS; }
int EAFSetReverse(int id, unsigned char on) { FOCUSER(id) f->reverse = on; return EAF_SUCCESS; }
int EAFGetReverse(int id, unsigned char *on) { FOCUSER(id) *on = f->reverse; return EAF_SUCCESS; }
int EAFGetMaxStep(int id, int *max) { FOCUSER(id) *max = f->maxStep; return EAF_SUCCESS; }
int EAFGetBacklash(int id, int *steps) { FOCUSER(id) *steps = f->backlash; return EAF_SUCCESS; }

int EAFSetMaxStep(int id, int max)
{
    FOCUSER(id)
    if (max < 1) return EAF_ERROR_INVALID_VALUE;
    f->maxStep = max;
    return EAF_SUCCESS;
}

int EAFSetBacklash(int id, int steps)
{
    FOCUSER(id)
    if (steps < 0 || steps > 255) return EAF_ERROR_INVALID_VALUE;
    f->backlash = steps;
    return EAF_SUCCESS;
}

int EAFGetFirmwareVersion(int id, unsigned char *major, unsigned char *minor, unsigned char *build)
{
    FOCUSER(id)
    *major = f->fw[0];
    *minor = f->fw[1];
    *build = f->fw[2];
    return EAF_SUCCESS;
}

int EAFGetSerialNumber(int id, EAF_ID *sn) { FOCUSER(id) memcpy(sn->id, f->serial, 8); return EAF_SUCCESS; }

/* The alias is up to 8 bytes, ended by the first zero. */
int EAFSetID(int id, EAF_ID alias)
{
    FOCUSER(id)
    memcpy(f->alias, alias.id, 8);
    f->alias[8] = 0;
    return EAF_SUCCESS;
}
