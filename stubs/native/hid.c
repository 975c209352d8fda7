/* Stand-in for the Windows HID class library (hid.dll): the functions that 098's driver imports. A device is a
   hidraw-like file in the folder $HID_DEVICES (else /tmp/hid) named by its vendor and product ids in hex,
   "04d8_f812" (a suffix tells several apart), as for the HidLibrary stand-in; setupapi.c lists these files and
   kernel32.c's CreateFileW opens them. Each write to the file hands the device one output report and each read
   takes one input report, report ID first. The devices here speak in reports of 64 bytes after the ID (a
   full-speed interrupt endpoint) in a vendor-defined collection, and carry no serial number or release number. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <dirent.h>
#include <fcntl.h>
#include <termios.h>
#include <sys/stat.h>

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct {
    uint16_t Usage, UsagePage, InputReportByteLength, OutputReportByteLength, FeatureReportByteLength;
    uint16_t Reserved[17], Counts[10];
} HIDP_CAPS;

enum { REPORT_LENGTH = 65 };
#define HIDP_STATUS_SUCCESS 0x00110000
#define HIDP_STATUS_INVALID_PREPARSED_DATA 0xC0110001

/* The interface class of HIDs, as Windows defines it. */
void HidD_GetHidGuid(GUID *guid)
{
    static const GUID hid = { 0x4D1E55B2, 0xF16F, 0x11CF, { 0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };
    *guid = hid;
}

/* The name, in the devices' folder, of the file that the handle (a file descriptor) has open; 0 if none. */
static int device_name(intptr_t handle, char *name, size_t size)
{
    const char *folder = getenv("HID_DEVICES") && *getenv("HID_DEVICES") ? getenv("HID_DEVICES") : "/tmp/hid";
    struct stat open, st;
    struct dirent *e;
    char path[1024];
    int found = 0;
    DIR *d = fstat((int)handle, &open) == 0 ? opendir(folder) : NULL;
    while (d && !found && (e = readdir(d))) {
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (e->d_name[0] != '.' && stat(path, &st) == 0 && st.st_dev == open.st_dev && st.st_ino == open.st_ino)
            found = snprintf(name, size, "%s", e->d_name) > 0;
    }
    if (d) closedir(d);
    return found;
}

/* The vendor and product ids that the device's file name gives. */
uint8_t HidD_GetAttributes(intptr_t handle, HIDD_ATTRIBUTES *attributes)
{
    char name[256];
    unsigned vid, pid;
    if (!device_name(handle, name, sizeof name) || sscanf(name, "%4x_%4x", &vid, &pid) != 2) return 0;
    attributes->VendorID = (uint16_t)vid;
    attributes->ProductID = (uint16_t)pid;
    attributes->VersionNumber = 0;
    return 1;
}

/* Windows keeps 2 to 512 input reports; a pseudo-terminal keeps what comes, so only the number is checked. */
uint8_t HidD_SetNumInputBuffers(intptr_t handle, uint32_t number)
{
    return number >= 2 && number <= 512 && fcntl((int)handle, F_GETFD) != -1;
}

uint8_t HidD_GetSerialNumberString(intptr_t handle, void *buffer, uint32_t length)
{
    return 0;
}

/* The device's report descriptor, parsed: here the capabilities themselves. */
uint8_t HidD_GetPreparsedData(intptr_t handle, void **data)
{
    char name[256];
    HIDP_CAPS *caps;
    if (!device_name(handle, name, sizeof name) || !(caps = calloc(1, sizeof *caps))) return 0;
    caps->UsagePage = 0xFF00;
    caps->Usage = 1;
    caps->InputReportByteLength = caps->OutputReportByteLength = REPORT_LENGTH;
    *data = caps;
    return 1;
}

uint32_t HidP_GetCaps(void *data, HIDP_CAPS *caps)
{
    if (!data) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    *caps = *(HIDP_CAPS *)data;
    return HIDP_STATUS_SUCCESS;
}

uint8_t HidD_FreePreparsedData(void *data)
{
    free(data);
    return 1;
}

/* Drops the input reports that the device has sent and nobody has read. */
uint8_t HidD_FlushQueue(intptr_t handle)
{
    return tcflush((int)handle, TCIFLUSH) == 0;
}
