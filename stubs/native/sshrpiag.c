/* Stand-in for the camera library sshrpiag.dll (a 2048 x 1536 monochrome guide/imaging camera on USB): the
   functions that 009's driver calls. The frame, binning, exposure time and gain are set first and take effect
   when ProgramCamera is called. ThreadedExposure returns at once; the exposure ends when its time has passed
   (isExposing then reads the image out into the caller's buffer) or when it is cancelled (read out with the
   time exposed so far). Pixel (x, y) of the sensor is ((x + 2y) mod 64) + ms * gain% / 1000, at most 255,
   so the image shows its position, exposure time and gain. Guide pulses are kept as the end time of each
   axis; the camera has no way to report them. */
#include <stdint.h>
#include <time.h>

#define WIDTH 2048
#define HEIGHT 1536

struct settings { int x, y, w, h, bin, ms, gain; };
static struct settings set = { 0, 0, WIDTH, HEIGHT, 1, 0, 50 }, cam = { 0, 0, WIDTH, HEIGHT, 1, 0, 50 };
static int opened, exposing, highvolume;
static uint8_t *target;
static int64_t started, guide_end_x, guide_end_y;

static int64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

static uint8_t pixel(int x, int y, int ms)
{
    int64_t v = ((x + 2 * y) & 63) + (int64_t)ms * cam.gain / 1000;
    return v > 255 ? 255 : (uint8_t)v;
}

/* Fills the caller's buffer row by row with the programmed frame, each pixel the mean of a bin x bin block. */
static void read_out(int ms)
{
    int w = cam.w / cam.bin, h = cam.h / cam.bin;
    for (int j = 0; j < h; j++)
        for (int i = 0; i < w; i++) {
            int sum = 0;
            for (int dy = 0; dy < cam.bin; dy++)
                for (int dx = 0; dx < cam.bin; dx++)
                    sum += pixel(cam.x + i * cam.bin + dx, cam.y + j * cam.bin + dy, ms);
            target[j * w + i] = (uint8_t)(sum / (cam.bin * cam.bin));
        }
    exposing = 0;
}

int openUSB(int device) { opened = device == 0; return opened; }
void closeUSB(void) { opened = 0; exposing = 0; }
void SetFrame(int x, int y, int w, int h) { set.x = x; set.y = y; set.w = w; set.h = h; }
void SetBinning(int mode) { set.bin = mode; }
void SetExpoTime(int ms) { set.ms = ms; }
void SetGainPCT(int r, int g, int b) { set.gain = (r + g + b) / 3; }
void HighVolumeUSB(int on) { highvolume = on; }

void ProgramCamera(int force)
{
    (void)force;
    if (opened) cam = set;
}

void ThreadedExposure(uint8_t *buffer)
{
    if (!opened) return;
    target = buffer;
    started = now_ms();
    exposing = 1;
}

int isExposing(void)
{
    if (exposing && now_ms() - started >= cam.ms) read_out(cam.ms);
    return exposing;
}

void CancelExposure(void)
{
    if (exposing) read_out((int)(now_ms() - started));
}

/* Shrinks a w x h image in place to (w / 2) x (h / 2), each pixel the mean of a 2 x 2 block. */
void BinImage(uint8_t *buffer, int w, int h)
{
    for (int j = 0; j < h / 2; j++)
        for (int i = 0; i < w / 2; i++) {
            const uint8_t *p = buffer + 2 * j * w + 2 * i;
            buffer[j * (w / 2) + i] = (uint8_t)((p[0] + p[1] + p[w] + p[w + 1]) / 4);
        }
}

/* Direction bits: 16 east, 32 north, 64 south, 128 west; pulse times in 10 ms, -1 for an axis left alone. */
void GuideCommandXY(int directions, int tx, int ty)
{
    if (!opened) return;
    if (tx >= 0 && (directions & 144)) guide_end_x = now_ms() + 10 * (int64_t)tx;
    if (ty >= 0 && (directions & 96)) guide_end_y = now_ms() + 10 * (int64_t)ty;
}

void CancelGuide(int x, int y)
{
    if (x) guide_end_x = 0;
    if (y) guide_end_y = 0;
}
