/* Stand-in for the Windows COM library (ole32.dll): the functions the parts import.
   CLSIDFromProgID reads the class id that a registration wrote under HKEY_CLASSES_ROOT\<ProgID>\CLSID,
   from the files in which Mono keeps its registry (key names in lower case): MONO_REGISTRY_PATH when set,
   else ~/.mono/registry, else /etc/mono/registry. The Co*ClassObject(s) functions keep the class objects that a
   local server registers. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <stdint.h>

typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define S_OK 0
#define CO_E_CLASSSTRING ((int32_t)0x800401F3)
#define CO_E_OBJNOTREG ((int32_t)0x800401FB)
#define E_OUTOFMEMORY ((int32_t)0x8007000E)
#define REGCLS_SUSPENDED 4

static int read_clsid(const char *root, const char *progid, char *text, size_t size)
{
    char path[1024];
    snprintf(path, sizeof path, "%s/ClassesRoot/%s/clsid/values.xml", root, progid);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    size_t n = fread(text, 1, size - 1, f);
    fclose(f);
    text[n] = 0;
    return 1;
}

int32_t CLSIDFromProgID(const uint16_t *wide, GUID *clsid)
{
    char progid[512], text[4096], root[900];
    size_t i = 0;
    for (; wide[i] && i < sizeof progid - 1; i++) progid[i] = (char)tolower(wide[i] & 0xff);
    progid[i] = 0;
    memset(clsid, 0, sizeof *clsid);
    const char *home = getenv("HOME"), *store = getenv("MONO_REGISTRY_PATH");
    snprintf(root, sizeof root, "%s/.mono/registry", home ? home : "");
    if (!(store && read_clsid(store, progid, text, sizeof text)) && !read_clsid(root, progid, text, sizeof text)
        && !read_clsid("/etc/mono/registry", progid, text, sizeof text))
        return CO_E_CLASSSTRING;
    char *brace = strchr(text, '{');
    unsigned int b[11];
    if (!brace || sscanf(brace, "{%8x-%4x-%4x-%2x%2x-%2x%2x%2x%2x%2x%2x}", &b[0], &b[1], &b[2], &b[3], &b[4],
                         &b[5], &b[6], &b[7], &b[8], &b[9], &b[10]) != 11)
        return CO_E_CLASSSTRING;
    clsid->d1 = b[0]; clsid->d2 = (uint16_t)b[1]; clsid->d3 = (uint16_t)b[2];
    for (i = 0; i < 8; i++) clsid->d4[i] = (uint8_t)b[3 + i];
    return S_OK;
}

/* The class objects that a local server registers, by cookie (index + 1). Each registration holds a reference to
   the object (IUnknown: QueryInterface, AddRef, Release) and is offered to clients once resumed. No client process
   activates a class on this machine: the table is what the server's registering and revoking leave. */
typedef struct { uint32_t (**vtbl)(void *); } IUnknown;
static struct { IUnknown *object; int suspended; } classes[64];

int32_t CoRegisterClassObject(const GUID *clsid, IUnknown *object, uint32_t context, uint32_t flags, uint32_t *cookie)
{
    (void)clsid; (void)context;
    for (uint32_t i = 0; i < sizeof classes / sizeof classes[0]; i++)
        if (!classes[i].object) {
            object->vtbl[1](object);
            classes[i].object = object;
            classes[i].suspended = (flags & REGCLS_SUSPENDED) != 0;
            *cookie = i + 1;
            return S_OK;
        }
    *cookie = 0;
    return E_OUTOFMEMORY;
}

int32_t CoRevokeClassObject(uint32_t cookie)
{
    if (cookie == 0 || cookie > sizeof classes / sizeof classes[0] || !classes[cookie - 1].object) return CO_E_OBJNOTREG;
    IUnknown *object = classes[cookie - 1].object;
    classes[cookie - 1].object = NULL;
    object->vtbl[2](object);
    return S_OK;
}

static int32_t offer_all(int suspended)
{
    for (size_t i = 0; i < sizeof classes / sizeof classes[0]; i++) classes[i].suspended = suspended;
    return S_OK;
}

int32_t CoResumeClassObjects(void) { return offer_all(0); }

int32_t CoSuspendClassObjects(void) { return offer_all(1); }
