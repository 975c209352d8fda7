/* Stand-in for the USB HID library AHid.dll that 048's guider driver loads: the functions that the driver calls.
   The library works only under the licence key that its maker issues, handed to AHid_Init. No key is issued for
   this stand-in, so its licence check refuses every key (AHID_LICENSE_ERROR) and the library stays uninitialised:
   registering, finding and writing a pipe answer AHID_NOT_INITIALIZED, as before a successful AHid_Init. */
#include <stdint.h>

enum { AHID_OK, AHID_DEVICE_ATTACHED, AHID_DEVICE_REMOVED, AHID_NOT_LISTED, AHID_IO_ERROR, AHID_NOT_INITIALIZED,
       AHID_LICENSE_ERROR };

int AHid_Init(void *wnd, const char *licence) { return AHID_LICENSE_ERROR; }

int AHid_Register(void **intf, uint32_t vid, uint32_t pid, int32_t mi, uint8_t id, uint8_t size, uint8_t type)
{
    *intf = 0;
    return AHID_NOT_INITIALIZED;
}

int AHid_Deregister(void *intf) { return AHID_NOT_INITIALIZED; }

int AHid_Find(void *intf) { return AHID_NOT_INITIALIZED; }

int AHid_Write(void *intf, const uint8_t *buffer, uint32_t count, uint32_t *written)
{
    *written = 0;
    return AHID_NOT_INITIALIZED;
}
