/* Stand-in for the camera library MELRODOR5IIDLL.dll (a USB CMOS camera with guide relays, up to 1280 x 1024,
   8 or 16 bits a pixel) and for RALBEBEXDLL.dll and SSAGProDLL.dll, which carry the same functions (mapped to
   this library in the parts' App.config): the functions that 059's, 065's and 101's drivers call.
   The drivers call SetFrame(width, height, 0, 0): the frame size, then the offset of its corner. SetExposureTime
   takes milliseconds; SingleExposure starts an exposure, which ends when its time has passed or when it is
   cancelled (read out with the time exposed so far); getFrameData then copies the frame, row by row, one byte a
   pixel at SetBit(8), two bytes (high byte first) at SetBit(16). The sensor's 12-bit value at (x, y) is
   ((x + 2y) mod 1024) + ms * gain / 10 + 16 * black level, plus 32 on odd rows unless line removal is on, at most
   4095; 8 bits give it divided by 16, 16 bits times 16. Mirroring flips the frame across (H) or down (V).
   Guide pulses are kept as the end time of each axis; the camera has no way to report them. */
#include <stdint.h>
#include <string.h>
#include <time.h>

#define WIDTH 1280
#define HEIGHT 1024

static int opened, exposing, bits = 8, fx, fy, fw = WIDTH, fh = HEIGHT, expo_ms, gain, black, hmirror, vmirror,
    line_removal, speed, frame_bytes;
static uint8_t frame[WIDTH * HEIGHT * 2];
static int64_t started, guide_end_x, guide_end_y;

static int64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

static void read_out(int ms)
{
    int bpp = bits > 8 ? 2 : 1;
    for (int j = 0; j < fh; j++)
        for (int i = 0; i < fw; i++) {
            int x = fx + (hmirror ? fw - 1 - i : i), y = fy + (vmirror ? fh - 1 - j : j);
            int64_t v = ((x + 2 * y) & 1023) + (int64_t)ms * gain / 10 + 16 * black + (line_removal || !(y & 1) ? 0 : 32);
            uint8_t *p = frame + ((size_t)j * fw + i) * bpp;
            if (v > 4095) v = 4095;
            if (bpp == 1) p[0] = (uint8_t)(v >> 4);
            else { p[0] = (uint8_t)(v >> 4); p[1] = (uint8_t)(v << 4); }
        }
    frame_bytes = fw * fh * bpp;
    exposing = 0;
}

int openUSB(int device) { opened = device == 0; return opened; }
void closeUSB(void) { opened = 0; exposing = 0; }
void SetBit(int i) { bits = i; }
void SetSpeed(int mode) { speed = mode; } /* the read-out speed; the image is the same at each */
void SetGain(int mode) { gain = mode; }
void SetExposureTime(int ms) { expo_ms = ms; }
void SetBlackLevel(int mode) { black = mode; }
void SetHMirror(int mode) { hmirror = mode; }
void SetVMirror(int mode) { vmirror = mode; }
void SetLineremoval(int mode) { line_removal = mode; }

/* A frame that does not lie on the sensor changes nothing. */
void SetFrame(int w, int h, int x, int y)
{
    if (w <= 0 || h <= 0 || x < 0 || y < 0 || x + w > WIDTH || y + h > HEIGHT) return;
    fw = w; fh = h; fx = x; fy = y;
}

void SingleExposure(void)
{
    if (!opened) return;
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

void getFrameData(uint8_t *buf, int size)
{
    if (isExposing()) return;
    memcpy(buf, frame, size < frame_bytes ? (size_t)size : (size_t)frame_bytes);
}

/* Averages each 2 x 2 block of a w x h image in place; the w/2 x h/2 result is packed at the start. */
void Bin2x2(uint8_t *img, int transferBit, int w, int h)
{
    int bpp = transferBit > 8 ? 2 : 1;
    for (int j = 0; j < h / 2; j++)
        for (int i = 0; i < w / 2; i++) {
            int sum = 0;
            for (int d = 0; d < 4; d++) {
                uint8_t *p = img + ((size_t)(2 * j + d / 2) * w + 2 * i + d % 2) * bpp;
                sum += bpp == 1 ? p[0] : p[0] << 8 | p[1];
            }
            uint8_t *q = img + ((size_t)j * (w / 2) + i) * bpp;
            if (bpp == 1) q[0] = (uint8_t)(sum / 4);
            else { q[0] = (uint8_t)(sum / 4 >> 8); q[1] = (uint8_t)(sum / 4); }
        }
}

/* Direction bits: 16 east, 32 north, 64 south, 128 west; pulse times in 10 ms, -1 for an axis left alone. */
void GuideCommand(int directions, int tx, int ty)
{
    if (!opened) return;
    if (tx >= 0 && (directions & 144)) guide_end_x = now_ms() + 10 * (int64_t)tx;
    if (ty >= 0 && (directions & 96)) guide_end_y = now_ms() + 10 * (int64_t)ty;
}

/* Axis bits: 1 the X axis (east/west), 2 the Y axis (north/south). */
void CancelGuide(int axis)
{
    if (axis & 1) guide_end_x = 0;
    if (axis & 2) guide_end_y = 0;
}
