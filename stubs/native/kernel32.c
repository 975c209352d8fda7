/* Stand-in for the Windows kernel library (kernel32.dll): the functions that the parts import. */
#define _GNU_SOURCE
#include <stdint.h>
#include <time.h>
#include <unistd.h>
#include <sys/syscall.h>
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <fcntl.h>
#include <errno.h>
#include <sys/mman.h>
#include <sys/stat.h>

/* Milliseconds since the machine started, wrapping at 2^32 as a DWORD does; handed back zero-extended, so a
   caller that declares it 64 bits wide reads the same value. */
uint64_t GetTickCount(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint32_t)((uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000);
}

/* Milliseconds since the machine started, without the wrap. */
uint64_t GetTickCount64(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

/* Waits the given milliseconds; nothing is ever queued to wake it early, so it returns 0. */
uint32_t SleepEx(uint32_t ms, int32_t alertable)
{
    struct timespec t = { ms / 1000, (long)(ms % 1000) * 1000000 };
    (void)alertable;
    while (nanosleep(&t, &t) != 0) { }
    return 0;
}

/* The calling thread's id as the system knows it (the id that PostThreadMessage takes). */
uint32_t GetCurrentThreadId(void)
{
    return (uint32_t)syscall(SYS_gettid);
}

/* A Windows library name or path (UTF-16) as the Linux file that stands in for it: "dir\x.dll" is
   "dir/libx.so", as Mono maps the names in DllImport. */
static void so_name(const uint16_t *w, char *out, size_t size)
{
    char path[1024];
    size_t n = 0;
    for (; w && *w && n < sizeof path - 1; w++)
        path[n++] = *w == '\\' ? '/' : *w < 0x80 ? (char)*w : '_';
    path[n] = 0;
    if (n > 4 && strcasecmp(path + n - 4, ".dll") == 0)
        path[n - 4] = 0;
    char *base = strrchr(path, '/');
    if (base) { *base++ = 0; snprintf(out, size, "%s/lib%s.so", path, base); }
    else snprintf(out, size, "lib%s.so", path);
}

/* Loads the library at the path; where no file stands there, the one of that name that the loader finds on
   its search path (LD_LIBRARY_PATH), where the native stand-ins are. */
void *LoadLibraryW(const uint16_t *name)
{
    char so[1100];
    so_name(name, so, sizeof so);
    void *h = dlopen(so, RTLD_NOW);
    const char *base = strrchr(so, '/');
    if (!h && base)
        h = dlopen(base + 1, RTLD_NOW);
    return h;
}

/* The handle of a library already loaded in the process, else NULL; it loads nothing. */
void *GetModuleHandleW(const uint16_t *name)
{
    char so[1100];
    so_name(name, so, sizeof so);
    return dlopen(so, RTLD_NOW | RTLD_NOLOAD);
}

/* LoadLibraryW for a name in the ANSI code page. */
void *LoadLibraryA(const char *name)
{
    uint16_t w[1024];
    size_t n = 0;
    for (; name && name[n] && n < 1023; n++)
        w[n] = (unsigned char)name[n];
    w[n] = 0;
    return LoadLibraryW(w);
}

/* Private profile (.ini) files, for 082: "[section]" lines holding "key=value" lines, names matched without
   regard to case. The file is named by a Windows path: its '\' stand for '/'. */
static FILE *ini_open(const char *file, const char *mode)
{
    char path[1024];
    snprintf(path, sizeof path, "%s", file ? file : "");
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    return fopen(path, mode);
}

/* The line without its surrounding blanks: for "[name]" the name, for "key=value" the key, with *value set. */
static char *ini_line(char *line, int *section, char **value)
{
    char *end = line + strlen(line);
    while (*line == ' ' || *line == '\t') line++;
    while (end > line && strchr(" \t\r\n", end[-1])) *--end = 0;
    *section = *line == '[' && end > line && end[-1] == ']';
    *value = NULL;
    if (*section) { end[-1] = 0; return line + 1; }
    char *eq = strchr(line, '=');
    if (eq) {
        for (*value = eq + 1; **value == ' ' || **value == '\t'; ++*value) ;
        for (*eq = 0; eq > line && (eq[-1] == ' ' || eq[-1] == '\t'); ) *--eq = 0;
    }
    return line;
}

/* The value of the key in the section, else the default, cut to size - 1 characters; returns its length. */
uint32_t GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buf, uint32_t size,
                                  const char *file)
{
    char line[1024], *value, *found = NULL;
    int in = 0, isSection;
    FILE *f = ini_open(file, "r");
    while (f && !found && fgets(line, sizeof line, f)) {
        char *name = ini_line(line, &isSection, &value);
        if (isSection) in = strcasecmp(name, section) == 0;
        else if (in && value && strcasecmp(name, key) == 0) found = value;
    }
    if (f) fclose(f);
    if (!size) return 0;
    snprintf(buf, size, "%s", found ? found : def ? def : "");
    return (uint32_t)strlen(buf);
}

/* Sets the key in the section, adding the key or the section where it is missing, and the file where there is
   none; nonzero on success, handed back 64 bits wide as the caller declares it. */
int64_t WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    static char text[1 << 16];
    char line[1024], copy[1024], *v;
    size_t n = 0;
    int in = 0, done = 0, isSection;
    FILE *f = ini_open(file, "r");
    while (f && n < sizeof text && fgets(line, sizeof line, f)) {
        char *name = ini_line(strcpy(copy, line), &isSection, &v);
        int here = !done && in && (isSection || (v && strcasecmp(name, key) == 0));
        if (here) {                             /* the key's line, or the end of its section */
            n += snprintf(text + n, sizeof text - n, "%s=%s\n", key, value);
            done = 1;
        }
        if (isSection) in = strcasecmp(name, section) == 0;
        if ((!here || isSection) && n < sizeof text)
            n += snprintf(text + n, sizeof text - n, "%s%s", line, strchr(line, '\n') ? "" : "\n");
    }
    if (f) fclose(f);
    if (!done && n < sizeof text)
        n += in ? snprintf(text + n, sizeof text - n, "%s=%s\n", key, value)
                : snprintf(text + n, sizeof text - n, "[%s]\n%s=%s\n", section, key, value);
    if (n >= sizeof text || !(f = ini_open(file, "w"))) return 0;
    fputs(text, f);
    return fclose(f) == 0;
}

/* Files, for 098's HID device files (hid.c): CreateFileW opens the file at the path (UTF-16, a '\' standing for
   '/') for reading, writing or both as the access asks, or, asked for neither, as a handle that only names the
   file; the handle is its file descriptor, INVALID_HANDLE_VALUE (-1) on failure. The dispositions CREATE_NEW (1)
   to TRUNCATE_EXISTING (5) hold; share mode, security, flags and template mean nothing here. */
intptr_t CreateFileW(const uint16_t *name, uint32_t access, uint32_t share, void *security, uint32_t disposition,
                     uint32_t flags, intptr_t template)
{
    static const int create[] = { 0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT, O_TRUNC };
    int mode = access & 0x80000000 ? (access & 0x40000000 ? O_RDWR : O_RDONLY) : access & 0x40000000 ? O_WRONLY : O_PATH;
    char path[1024];
    size_t n = 0;
    if (!name || disposition < 1 || disposition > 5) return -1;
    for (; *name && n < sizeof path - 3; name++) {      /* as UTF-8 */
        uint16_t c = *name == '\\' ? '/' : *name;
        if (c < 0x80) path[n++] = (char)c;
        else if (c < 0x800) { path[n++] = (char)(0xC0 | c >> 6); path[n++] = (char)(0x80 | (c & 0x3F)); }
        else { path[n++] = (char)(0xE0 | c >> 12); path[n++] = (char)(0x80 | (c >> 6 & 0x3F)); path[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    path[n] = 0;
    return open(path, mode | create[disposition] | O_NOCTTY | O_CLOEXEC, 0666);
}

/* Reads what the handle has, up to count bytes, waiting for it (the overlapped structure is not used); at the end
   of a file, 0 bytes. Nonzero on success. */
int32_t ReadFile(intptr_t handle, void *buffer, uint32_t count, uint32_t *done, void *overlapped)
{
    ssize_t n;
    do n = read((int)handle, buffer, count); while (n < 0 && errno == EINTR);
    if (done) *done = n > 0 ? (uint32_t)n : 0;
    return n >= 0;
}

/* Writes the count bytes to the handle, waiting as needed. Nonzero when all are written. */
int32_t WriteFile(intptr_t handle, const void *buffer, uint32_t count, uint32_t *done, void *overlapped)
{
    uint32_t n = 0;
    ssize_t w = 0;
    while (n < count && ((w = write((int)handle, (const char *)buffer + n, count - n)) > 0 || (w < 0 && errno == EINTR)))
        if (w > 0) n += (uint32_t)w;
    if (done) *done = n;
    return n == count;
}

/* 061's camera driver names the folder its SDK is loaded from. The libraries here are found on LD_LIBRARY_PATH,
   so there is nothing to change: nonzero, done. */
int32_t SetDllDirectory(const char *path)
{
    return 1;
}

/* Named shared memory (061's filter-wheel pass-through): a mapping backed by the paging file (hFile -1) is a
   POSIX shared memory object of that name, made or opened and grown to the size asked; its handle is the file
   descriptor, 0 on failure. A view maps it for reading, and for writing when FILE_MAP_WRITE (2) is asked. */
static struct { void *at; size_t size; } views[16];

intptr_t CreateFileMapping(int32_t file, void *security, uint32_t protect, uint32_t sizeHigh, uint32_t sizeLow,
                           const char *name)
{
    char path[256] = "/";
    struct stat st;
    off_t size = (off_t)sizeHigh << 32 | sizeLow;
    if (file != -1 || !name || !*name) return 0;
    for (size_t i = 1; *name && i < sizeof path - 1; name++) path[i++] = *name == '/' || *name == '\\' ? '_' : *name;
    int fd = shm_open(path, O_RDWR | O_CREAT | O_CLOEXEC, 0666);
    if (fd < 0) return 0;
    if (fstat(fd, &st) == 0 && (st.st_size >= size || ftruncate(fd, size) == 0)) return fd;
    close(fd);
    return 0;
}

void *MapViewOfFile(intptr_t mapping, uint32_t access, uint32_t offsetHigh, uint32_t offsetLow, size_t bytes)
{
    struct stat st;
    off_t offset = (off_t)offsetHigh << 32 | offsetLow;
    if (!bytes) bytes = fstat((int)mapping, &st) == 0 ? (size_t)(st.st_size - offset) : 0;
    void *at = mmap(NULL, bytes, access & 2 ? PROT_READ | PROT_WRITE : PROT_READ, MAP_SHARED, (int)mapping, offset);
    if (at == MAP_FAILED) return NULL;
    for (int i = 0; i < 16; i++) if (!views[i].at) { views[i].at = at; views[i].size = bytes; break; }
    return at;
}

int32_t UnmapViewOfFile(void *at)
{
    for (int i = 0; i < 16; i++)
        if (at && views[i].at == at) { views[i].at = NULL; return munmap(at, views[i].size) == 0; }
    return 0;
}

int32_t CloseHandle(intptr_t handle)
{
    return close((int)handle) == 0;
}

/* 046's SDK wrapper writes debug messages; no debugger listens here, so they go nowhere, as on Windows with none
   attached. */
void OutputDebugStringA(const char *message)
{
}
