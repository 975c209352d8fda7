/* Stand-in for the camera library SSAG_DRV.dll (a 1280 x 1024 monochrome autoguider on USB): the functions
   that 070's driver calls. ProgramCamera sets exposure time, frame and gain, SetBinning (0: 1x1, 1: 2x2) and
   SetNoiseReduction the rest. ThreadedExposure returns at once; the exposure ends when its time has passed or
   when it is cancelled (read out with the time exposed so far). The image, packed row by row at the binned
   size, goes into the buffer handed to ThreadedExposure and is kept for GETBUFFER, which gives it in buffer
   mode 1 (high resolution, 8 bits a pixel), the only mode made here. Sensor pixel (x, y) is
   ((x + 2y) mod 64) + ms * gain / 1000, at most 255, plus a fixed pattern ((7x + 13y) mod 5) that noise
   reduction takes out. Guide pulses are kept as the end time of each axis; the camera has no way to report them. */
#include <stdint.h>
#include <string.h>
#include <time.h>

#define WIDTH 1280
#define HEIGHT 1024

static int opened, exposing, fx, fy, fw = WIDTH, fh = HEIGHT, bin = 1, expo_ms, gain = 50, noise_reduction, buffer_mode;
static uint8_t frame[WIDTH * HEIGHT], *target;
static int64_t started, guide_end_x, guide_end_y;

static int64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

static int pixel(int x, int y, int ms)
{
    int64_t v = ((x + 2 * y) & 63) + (int64_t)ms * gain / 1000 + (noise_reduction ? 0 : (7 * x + 13 * y) % 5);
    return v > 255 ? 255 : (int)v;
}

static void read_out(int ms)
{
    int w = fw / bin, h = fh / bin;
    for (int j = 0; j < h; j++)
        for (int i = 0; i < w; i++) {
            int sum = 0;
            for (int dy = 0; dy < bin; dy++)
                for (int dx = 0; dx < bin; dx++)
                    sum += pixel(fx + i * bin + dx, fy + j * bin + dy, ms);
            frame[j * w + i] = (uint8_t)(sum / (bin * bin));
        }
    memcpy(target, frame, (size_t)w * h);
    exposing = 0;
}

int openUSB(int device) { opened = device == 0; return opened; }
void closeUSB(void) { opened = 0; exposing = 0; }
void SetBinning(int mode) { bin = mode + 1; }
void SetNoiseReduction(int mode) { noise_reduction = mode; }
void SETBUFFERMODE(int mode) { buffer_mode = mode; }

/* Returns 1 when the frame lies on the sensor, else 0 and nothing changes. */
int ProgramCamera(int ms, int x, int y, int w, int h, int g, int p6, int p7, int p8)
{
    (void)p6; (void)p7; (void)p8;
    if (!opened || ms < 0 || x < 0 || y < 0 || w <= 0 || h <= 0 || x + w > WIDTH || y + h > HEIGHT) return 0;
    expo_ms = ms; fx = x; fy = y; fw = w; fh = h; gain = g;
    return 1;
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
    if (exposing && now_ms() - started >= expo_ms) read_out(expo_ms);
    return exposing;
}

void CancelExposure(void)
{
    if (exposing) read_out((int)(now_ms() - started));
}

void GETBUFFER(uint8_t *buffer, int size)
{
    if (buffer_mode != 1 || isExposing()) return;
    memcpy(buffer, frame, size < (int)sizeof frame ? (size_t)size : sizeof frame);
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
