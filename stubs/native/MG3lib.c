/* Stand-in for the guider library MG3lib.dll (090's MG3 autoguider on its FTDI USB link): the members that 090's
   MG3API calls on connecting and from its panel, under plain names to which 090's ASCOMLORMELORAPP.dll.config maps
   their decorated entry points. The guider is powered on and in application mode (boot 0), firmware 0x123, extra
   version 7. Its display is 640 x 480 at 16 bits, pixel (x, y) ((x + y) & 31) << 11, with a white bar two rows high
   at row 10 + 20 * (last key pressed); twelve LEDs, LED k lit while key k is held. Dithering settings are kept as
   they are set (on, 2.5 pixels, every 15 frames at the start). FormatResult gives each status code's text from a
   fixed table. */
#include <stdint.h>
#include <string.h>

struct devinfo {
    char ft_serial[9], ft_descr[65];
    int is_boot;
    uint16_t prot_ver, extra_ver;
    uint32_t chip_id[2];
    char uid[17];
    uint8_t pcb_pins;
    char distr_name[33];
};
struct dithparams { int enable; float diameter; int period; };

static struct dithparams dither = { 1, 2.5f, 15 };
static int last_key, held[6];

int ReadDeviceInfo(struct devinfo *p)
{
    memset(p, 0, sizeof *p);
    strcpy(p->ft_serial, "MG3A0001");
    strcpy(p->ft_descr, "LORMELOR3 autoguider");
    p->prot_ver = 0x123;
    p->extra_ver = 7;
    p->chip_id[0] = 0x30313233;
    strcpy(p->uid, "0123456789ABCDEF");
    strcpy(p->distr_name, "Generic");
    return 0;
}

int GetDeviceMode(int *pboot, uint16_t *pver, uint16_t *pextra)
{
    *pboot = 0;
    *pver = 0x123;
    *pextra = 7;
    return 0;
}

int UpdateDisplay(uint16_t *buf, uint8_t *leds, _Bool fullfrm)
{
    (void)fullfrm;
    for (int y = 0; y < 480; y++)
        for (int x = 0; x < 640; x++)
            buf[y * 640 + x] = y / 2 == 5 + 10 * last_key ? 0xFFFF : (uint16_t)(((x + y) & 31) << 11);
    for (int k = 0; k < 12; k++)
        leds[k] = k < 6 && held[k];
    return 0;
}

int GetFunctionState(int *pires)
{
    *pires = 0;
    return 0;
}

int InsertButtonEvent(int bcode, _Bool keyup)
{
    if (bcode < 0 || bcode > 5)
        return 0xC8;
    last_key = bcode;
    held[bcode] = !keyup;
    return 0;
}

int ReadDitheringPrms(struct dithparams *pd)
{
    *pd = dither;
    return 0;
}

int SetDitheringPrms(const struct dithparams *pd)
{
    dither = *pd;
    return 0;
}

const char *FormatResult(int code)
{
    switch (code) {
    case 0x00: return "OK";
    case 0x01: return "Failed to open device";
    case 0x02: return "Device not opened";
    case 0x0D: return "Device powered off";
    case 0x39: return "No answer";
    case 0x46: return "Function busy";
    case 0xC8: return "Wrong argument given";
    default: return "Unknown result";
    }
}
