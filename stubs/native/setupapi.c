/* Stand-in for the Windows setup API (setupapi.dll): the functions that 098's driver imports to list the HID
   device interfaces present. These are the device files in $HID_DEVICES (else /tmp/hid), in the order of their
   names (see hid.c); a link whose device has gone is not present. No other interface class has devices here. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <dirent.h>
#include <unistd.h>

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t cbSize; GUID InterfaceClassGuid; uint32_t Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { int count; char **paths; } DEVICE_SET;

enum { DIGCF_DEVICEINTERFACE = 0x10, SPINT_ACTIVE = 1 };
static const GUID hid = { 0x4D1E55B2, 0xF16F, 0x11CF, { 0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };

static int visible(const struct dirent *e) { return e->d_name[0] != '.'; }

/* The set of the device interfaces of the class; a set, empty or not, is always made. */
void *SetupDiGetClassDevsW(const GUID *guid, const uint16_t *enumerator, void *parent, uint32_t flags)
{
    const char *folder = getenv("HID_DEVICES") && *getenv("HID_DEVICES") ? getenv("HID_DEVICES") : "/tmp/hid";
    DEVICE_SET *set = calloc(1, sizeof *set);
    struct dirent **names;
    int n = guid && memcmp(guid, &hid, sizeof hid) == 0 && (flags & DIGCF_DEVICEINTERFACE)
            ? scandir(folder, &names, visible, alphasort) : -1;
    if (n > 0) set->paths = calloc(n, sizeof *set->paths);
    for (int i = 0; i < n; i++) {
        char *path = malloc(strlen(folder) + strlen(names[i]->d_name) + 2);
        strcat(strcat(strcpy(path, folder), "/"), names[i]->d_name);
        if (access(path, F_OK) == 0) set->paths[set->count++] = path;
        else free(path);
        free(names[i]);
    }
    if (n >= 0) free(names);
    return set;
}

int32_t SetupDiEnumDeviceInterfaces(DEVICE_SET *set, void *devinfo, const GUID *guid, uint32_t index,
                                    SP_DEVICE_INTERFACE_DATA *data)
{
    if (!set || index >= (uint32_t)set->count) return 0;
    data->InterfaceClassGuid = *guid;
    data->Flags = SPINT_ACTIVE;
    data->Reserved = index;
    return 1;
}

/* The interface's device path (UTF-16, after the DWORD cbSize); with no room for it, only the size it needs. */
int32_t SetupDiGetDeviceInterfaceDetailW(DEVICE_SET *set, const SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail,
                                         uint32_t size, uint32_t *required, void *devinfo)
{
    if (!set || data->Reserved >= (uintptr_t)set->count) return 0;
    const char *path = set->paths[data->Reserved];
    uint32_t need = 4 + 2 * (strlen(path) + 1);
    if (required) *required = need;
    if (!detail || size < need) return 0;
    for (size_t i = 0; i <= strlen(path); i++) {
        detail[4 + 2 * i] = (uint8_t)path[i];
        detail[5 + 2 * i] = 0;
    }
    return 1;
}

int32_t SetupDiDestroyDeviceInfoList(DEVICE_SET *set)
{
    if (!set) return 0;
    for (int i = 0; i < set->count; i++) free(set->paths[i]);
    free(set->paths);
    free(set);
    return 1;
}
