/* Stand-in for the vendor's mount library meade.dll (its cdecl API over a serial link to the mount): the
   functions that 099's driver calls, over a Pulsar 2 mount kept in a small state per handle (not the hardware).
   Connecting (InitializeSync) reaches the mount when the port set is a Windows name "COM<n>" (n 1..255) and the
   device type is Pulsar 2 (5). The mount is a German equatorial one: it keeps its axes as hour angle and
   declination, so its RA is the local sidereal time (from its clock and longitude) less the hour angle. Tracking
   (off, sidereal, lunar, solar) turns the hour angle; a goto, park or home slews both axes at 8 degrees a second
   (gotos below the horizon and any motion while parked are refused); moves run at the speed set last (guide,
   center, find, slew); a pulse guide runs at half the sidereal rate for its time. It starts at home (the pole,
   hour angle 0), not tracking. Angles are in radians, but GetHAST gives hour angle and sidereal time in hours. */
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

#define MAXMOUNTS 8
#define SID (2 * M_PI / 86164.0905)           /* sidereal rate, radians of hour angle a second */
#define DEG (M_PI / 180)
#define GOTO_RATE (8 * DEG)

enum { gbConnected, gbAtHome, gbAtPark, gbCanFindHome, gbCanPark, gbCanSetPark, gbCanUnPark, gbCanPulseGuide,
       gbCanSetTracking, gbCanSetHemisphere, gbCanSetPierSide, gbCanSlew, gbCanSync, gbSlewing, gbGuideSlewing };
enum { trOff = 1, trSidereal, trLunar, trSolar };
enum { psEast = 2, psWest };
enum { toNone, toTarget, toPark, toHome };    /* what a slew is heading for */

typedef struct {
    int used, connected, deviceType, tracking, pier, parked, atHome, slew, speed, moveRA, moveDec;
    char port[64];
    double ha, dec, targetRA, targetDec, lon, lat, parkHA, parkDec, clockOffset, last, guideEndRA, guideEndDec;
    int guideRA, guideDec;                     /* sign of the running pulse on each axis */
} Mount;

static Mount mounts[MAXMOUNTS];
static const double speeds[] = { 0.5 * SID, 16 * SID, 1 * DEG, 5 * DEG };   /* msGuide .. msSlew */
static const double trackFactor[] = { 0, 0, 1, 14.685 / 15.041, 15.0 / 15.041 };

static double monotonic(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec + t.tv_nsec / 1e9; }
static double wrap(double a) { a = fmod(a + M_PI, 2 * M_PI); return a < 0 ? a + M_PI : a - M_PI; }   /* to -pi..pi */
static double clampDec(double d) { return d > M_PI / 2 ? M_PI / 2 : d < -M_PI / 2 ? -M_PI / 2 : d; }

/* Local sidereal time in radians from the mount's clock (the computer's UTC plus the offset it was set to). */
static double lst(Mount *m)
{
    struct timespec t;
    clock_gettime(CLOCK_REALTIME, &t);
    double jd = (t.tv_sec + t.tv_nsec / 1e9 + m->clockOffset) / 86400.0 + 2440587.5;
    double gmst = fmod(18.697374558 + 24.06570982441908 * (jd - 2451545.0), 24.0);
    return fmod(gmst * M_PI / 12 + m->lon + 4 * M_PI, 2 * M_PI);
}

static double altitude(Mount *m, double ha, double dec)
{
    return asin(sin(dec) * sin(m->lat) + cos(dec) * cos(m->lat) * cos(ha));
}

static Mount *get(uint32_t h) { return h >= 1 && h <= MAXMOUNTS && mounts[h - 1].used ? &mounts[h - 1] : 0; }

static double step(double from, double to, double max, int *there)
{
    double d = to - from;
    if (fabs(d) <= max) return to;
    *there = 0;
    return from + (d > 0 ? max : -max);
}

/* Brings the axes up to now: tracking, moves, pulse guides and a running slew. */
static void advance(Mount *m)
{
    double now = monotonic(), dt = now - m->last;
    m->ha = wrap(m->ha + trackFactor[m->tracking] * SID * dt);
    m->ha = wrap(m->ha - m->moveRA * speeds[m->speed] * dt);          /* east raises RA: the hour angle falls */
    m->dec = clampDec(m->dec + m->moveDec * speeds[m->speed] * dt);
    if (m->guideRA) m->ha = wrap(m->ha - m->guideRA * 0.5 * SID * (fmin(now, m->guideEndRA) - fmin(m->last, m->guideEndRA)));
    if (m->guideDec) m->dec = clampDec(m->dec + m->guideDec * 0.5 * SID * (fmin(now, m->guideEndDec) - fmin(m->last, m->guideEndDec)));
    if (now >= m->guideEndRA) m->guideRA = 0;
    if (now >= m->guideEndDec) m->guideDec = 0;
    if (m->slew) {
        double ha = m->slew == toTarget ? wrap(lst(m) - m->targetRA) : m->slew == toPark ? m->parkHA : 0;
        double dec = m->slew == toTarget ? m->targetDec : m->slew == toPark ? m->parkDec : (m->lat < 0 ? -M_PI / 2 : M_PI / 2);
        int there = 1;
        m->ha = wrap(m->ha + step(0, wrap(ha - m->ha), GOTO_RATE * dt, &there));
        m->dec = step(m->dec, dec, GOTO_RATE * dt, &there);
        if (there) {
            if (m->slew == toPark) m->parked = 1;
            if (m->slew == toHome) m->atHome = 1;
            m->slew = toNone;
        }
    }
    m->last = now;
}

/* The mount, brought up to now, if the handle is connected. */
static Mount *live(uint32_t h)
{
    Mount *m = get(h);
    if (!m || !m->connected) return 0;
    advance(m);
    return m;
}

static void moved(Mount *m) { m->atHome = 0; }

/* Starts a slew; a park or home stops tracking first. */
static void slewTo(Mount *m, int to, double ha)
{
    m->slew = to;
    m->moveRA = m->moveDec = 0;
    m->pier = ha >= 0 ? psEast : psWest;
    if (to != toTarget) m->tracking = trOff;
    moved(m);
}

uint32_t Create(uint32_t id)
{
    (void)id;
    for (int i = 0; i < MAXMOUNTS; i++)
        if (!mounts[i].used) {
            Mount *m = &mounts[i];
            memset(m, 0, sizeof *m);
            m->used = 1;
            m->tracking = trOff;
            m->lat = 48 * DEG;
            m->lon = 11 * DEG;
            m->dec = m->parkDec = M_PI / 2;
            m->pier = psEast;
            m->atHome = 1;
            m->last = monotonic();
            return i + 1;
        }
    return 0;
}

void Release(uint32_t h) { Mount *m = get(h); if (m) m->used = 0; }

void SetPort(uint32_t h, uint32_t high, const char *name)
{
    Mount *m = get(h);
    if (!m) return;
    size_t n = strnlen(name, high + 1);
    if (n >= sizeof m->port) n = sizeof m->port - 1;
    memcpy(m->port, name, n);
    m->port[n] = 0;
}

void SetDeviceType(uint32_t h, uint32_t type) { Mount *m = get(h); if (m) m->deviceType = type; }

void InitializeSync(uint32_t h)
{
    Mount *m = get(h);
    int n = 0, end = 0;
    if (!m) return;
    advance(m);
    m->connected = m->deviceType == 5 && sscanf(m->port, "COM%d%n", &n, &end) == 1 && !m->port[end] && n >= 1 && n <= 255;
}

void UnInitialize(uint32_t h) { Mount *m = get(h); if (m) { advance(m); m->connected = 0; } }

uint8_t GetBoolean(uint32_t h, uint32_t index, uint8_t *value)
{
    Mount *m = get(h);
    if (m && index == gbConnected) { *value = (uint8_t)m->connected; return 1; }
    if (!(m = live(h))) return 0;
    switch (index) {
    case gbAtHome: *value = m->atHome; break;
    case gbAtPark: *value = m->parked; break;
    case gbSlewing: *value = m->slew != toNone || m->moveRA || m->moveDec; break;
    case gbGuideSlewing: *value = m->guideRA || m->guideDec; break;
    case gbCanSetHemisphere: *value = 0; break;
    default:
        if (index > gbGuideSlewing) return 0;
        *value = 1;
    }
    return 1;
}

uint8_t GetInteger(uint32_t h, uint32_t index, int32_t *value)
{
    if (!live(h) || index != 0) return 0;
    *value = 3;                                /* German equatorial */
    return 1;
}

uint8_t SetSpeed(uint32_t h, uint32_t speed)
{
    Mount *m = live(h);
    if (!m || speed > 3) return 0;
    m->speed = speed;
    return 1;
}

uint8_t StartMove(uint32_t h, uint32_t direction)
{
    Mount *m = live(h);
    if (!m || m->parked || direction < 1 || direction > 4) return 0;
    m->slew = toNone;
    if (direction <= 2) m->moveDec = direction == 1 ? 1 : -1;
    else m->moveRA = direction == 3 ? 1 : -1;
    moved(m);
    return 1;
}

uint8_t StopMove(uint32_t h, uint32_t direction)
{
    Mount *m = live(h);
    if (!m) return 0;
    switch (direction) {
    case 1: case 2: if (m->moveDec != (direction == 1 ? 1 : -1)) return 0; m->moveDec = 0; return 1;
    case 3: case 4: if (m->moveRA != (direction == 3 ? 1 : -1)) return 0; m->moveRA = 0; return 1;
    case 5: m->slew = toNone; return 1;
    }
    return 0;
}

uint8_t SetEQ(uint32_t h, double ra, double dec)
{
    Mount *m = live(h);
    if (!m || ra < 0 || ra >= 2 * M_PI || fabs(dec) > M_PI / 2) return 0;
    m->targetRA = ra;
    m->targetDec = dec;
    return 1;
}

uint8_t GoTo(uint32_t h)
{
    Mount *m = live(h);
    if (!m || m->parked) return 0;
    double ha = wrap(lst(m) - m->targetRA);
    if (altitude(m, ha, m->targetDec) < 0) return 0;
    slewTo(m, toTarget, ha);
    return 1;
}

uint8_t Synchronize(uint32_t h)
{
    Mount *m = live(h);
    if (!m || m->parked || m->slew) return 0;
    m->ha = wrap(lst(m) - m->targetRA);
    m->dec = m->targetDec;
    m->pier = m->ha >= 0 ? psEast : psWest;
    return 1;
}

uint8_t SetDateTimeUTC(uint32_t h, int32_t year, int32_t month, int32_t day, int32_t hour, int32_t minute,
                       int32_t second, int32_t ms)
{
    Mount *m = live(h);
    if (!m || month < 1 || month > 12 || day < 1 || day > 31 || hour < 0 || hour > 23 || minute < 0 || minute > 59 ||
        second < 0 || second > 59 || ms < 0 || ms > 999) return 0;
    struct tm t = { .tm_year = year - 1900, .tm_mon = month - 1, .tm_mday = day, .tm_hour = hour, .tm_min = minute, .tm_sec = second };
    struct timespec now;
    clock_gettime(CLOCK_REALTIME, &now);
    m->clockOffset = timegm(&t) + ms / 1000.0 - (now.tv_sec + now.tv_nsec / 1e9);
    return 1;
}

uint8_t SetCoordinates(uint32_t h, double lon, double lat)
{
    Mount *m = live(h);
    if (!m || fabs(lon) > M_PI || fabs(lat) > M_PI / 2) return 0;
    m->lon = lon;
    m->lat = lat;
    return 1;
}

uint8_t GetRADec(uint32_t h, double *ra, double *dec)
{
    Mount *m = live(h);
    if (!m) return 0;
    *ra = fmod(lst(m) - m->ha + 4 * M_PI, 2 * M_PI);
    *dec = m->dec;
    return 1;
}

uint8_t GetTargetRADec(uint32_t h, double *ra, double *dec)
{
    Mount *m = live(h);
    if (!m) return 0;
    *ra = m->targetRA;
    *dec = m->targetDec;
    return 1;
}

uint8_t GetAltAz(uint32_t h, double *alt, double *az)
{
    Mount *m = live(h);
    if (!m) return 0;
    *alt = altitude(m, m->ha, m->dec);
    double a = atan2(-cos(m->dec) * sin(m->ha), sin(m->dec) * cos(m->lat) - cos(m->dec) * sin(m->lat) * cos(m->ha));
    *az = a < 0 ? a + 2 * M_PI : a;
    return 1;
}

uint8_t GetLonLat(uint32_t h, double *lon, double *lat)
{
    Mount *m = live(h);
    if (!m) return 0;
    *lon = m->lon;
    *lat = m->lat;
    return 1;
}

uint8_t GetPierSide(uint32_t h, int32_t *ps)
{
    Mount *m = live(h);
    if (!m) return 0;
    *ps = m->pier;
    return 1;
}

uint8_t SetPierSide(uint32_t h, int32_t ps)
{
    Mount *m = live(h);
    if (!m || m->parked || (ps != psEast && ps != psWest)) return 0;
    m->pier = ps;
    return 1;
}

uint8_t GetTracking(uint32_t h, int32_t *tracking)
{
    Mount *m = live(h);
    if (!m) return 0;
    *tracking = m->tracking;
    return 1;
}

uint8_t SetTracking(uint32_t h, int32_t tracking)
{
    Mount *m = live(h);
    if (!m || tracking < trOff || tracking > trSolar || (tracking != trOff && (m->parked || m->slew > toTarget))) return 0;
    m->tracking = tracking;
    if (tracking != trOff) moved(m);
    return 1;
}

uint8_t GetHAST(uint32_t h, double *ha, double *st)
{
    Mount *m = live(h);
    if (!m) return 0;
    *ha = m->ha * 12 / M_PI;
    *st = lst(m) * 12 / M_PI;
    return 1;
}

uint8_t PulseGuide(uint32_t h, int32_t raMs, int32_t decMs)
{
    Mount *m = live(h);
    if (!m || m->parked) return 0;
    double now = monotonic();
    if (raMs) { m->guideRA = raMs > 0 ? 1 : -1; m->guideEndRA = now + fabs(raMs / 1000.0); }
    if (decMs) { m->guideDec = decMs > 0 ? 1 : -1; m->guideEndDec = now + fabs(decMs / 1000.0); }
    if (raMs || decMs) moved(m);
    return 1;
}

uint8_t SetPark(uint32_t h)
{
    Mount *m = live(h);
    if (!m) return 0;
    m->parkHA = m->ha;
    m->parkDec = m->dec;
    return 1;
}

uint8_t Park(uint32_t h)
{
    Mount *m = live(h);
    if (!m) return 0;
    if (!m->parked) slewTo(m, toPark, m->parkHA);
    return 1;
}

uint8_t Unpark(uint32_t h)
{
    Mount *m = live(h);
    if (!m) return 0;
    if (m->parked) { m->parked = 0; m->tracking = trSidereal; }
    return 1;
}

uint8_t Home(uint32_t h)
{
    Mount *m = live(h);
    if (!m || m->parked) return 0;
    slewTo(m, toHome, 0);
    return 1;
}
