/* Stand-in for the Windows user interface library (user32.dll): the functions that the parts import.
   Windows here are Mono's own (drawn on X11); the stand-in keeps no window list and does not reorder them. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/uio.h>
#include <unistd.h>

#define SWP_NOSIZE 1
#define SWP_NOMOVE 2

/* Succeeds (nonzero) for a window handle; Mono's windows are not moved, sized or restacked from here. */
int32_t SetWindowPos(intptr_t hwnd, intptr_t after, int32_t x, int32_t y, int32_t cx, int32_t cy, uint32_t flags)
{
    (void)after; (void)x; (void)y; (void)cx; (void)cy; (void)flags;
    return hwnd != 0;
}

/* PostThreadMessage: a thread's message loop here is Mono's Windows Forms loop on X11. Mono carries a posted
   message as an X ClientMessage of type _SWF_PostMessageAtom (data: window, message, wParam, lParam) sent to a
   window of the loop's thread, and its GetMessage ends the loop on WM_QUIT. The stand-in sends that event over an
   X connection of its own (libxcb, raw protocol requests) to each top-level window that this process owns, the
   owner's process id coming from the X-Resource extension (X knows processes, not threads: a local server's
   windows are all its main thread's). FALSE when the thread does not exist or this process has no window. */
typedef struct { size_t count; void *extension; uint8_t opcode, isvoid; } XRequest;
static struct { const char *name; int id; } x_resource = { "X-Resource", 0 };
static unsigned (*x_send)(void *, int, struct iovec *, const XRequest *);
static uint8_t *(*x_reply)(void *, unsigned, void **);

/* Sends one request (libxcb fills in its first 4 bytes) and returns its reply, to be freed; none for a void one. */
static uint8_t *x_request(void *c, void *extension, uint8_t opcode, void *body, size_t size, int isvoid)
{
    struct iovec parts[4] = { { 0 }, { 0 }, { body, size }, { NULL, -size & 3 } };
    XRequest request = { 2, extension, opcode, (uint8_t)isvoid };
    unsigned sequence = x_send(c, isvoid ? 0 : 1, parts + 2, &request);
    return isvoid ? NULL : x_reply(c, sequence, NULL);
}

int32_t PostThreadMessage(uint32_t thread, uint32_t msg, uintptr_t wparam, intptr_t lparam)
{
    static const char name[] = "_SWF_PostMessageAtom";
    char task[64];
    int sent = 0;
    snprintf(task, sizeof task, "/proc/self/task/%u", thread);
    void *xcb = dlopen("libxcb.so.1", RTLD_LAZY);
    if (access(task, F_OK) != 0 || !xcb) return 0;
    void *(*x_connect)(const char *, int *) = (void *(*)(const char *, int *))dlsym(xcb, "xcb_connect");
    int (*x_error)(void *) = (int (*)(void *))dlsym(xcb, "xcb_connection_has_error");
    const void *(*x_setup)(void *) = (const void *(*)(void *))dlsym(xcb, "xcb_get_setup");
    struct { uint32_t *screen; int rem, index; } (*x_roots)(const void *) = dlsym(xcb, "xcb_setup_roots_iterator");
    int (*x_flush)(void *) = (int (*)(void *))dlsym(xcb, "xcb_flush");
    void (*x_close)(void *) = (void (*)(void *))dlsym(xcb, "xcb_disconnect");
    x_send = dlsym(xcb, "xcb_send_request");
    x_reply = dlsym(xcb, "xcb_wait_for_reply");
    void *c = x_connect(NULL, NULL);
    if (x_error(c)) { x_close(c); return 0; }

    uint8_t intern[8 + sizeof name] = { 0, 1 };   /* InternAtom, only if it exists (Mono made it) */
    *(uint16_t *)(intern + 4) = sizeof name - 1;
    memcpy(intern + 8, name, sizeof name - 1);
    uint8_t *atom = x_request(c, NULL, 16, intern, 8 + sizeof name - 1, 0);
    uint8_t *tree = x_request(c, NULL, 15, (uint32_t[]){ 0, *x_roots(x_setup(c)).screen }, 8, 0);   /* QueryTree */
    for (int i = 0; atom && tree && *(uint32_t *)(atom + 8) && i < *(uint16_t *)(tree + 16); i++) {
        uint32_t window = ((uint32_t *)(tree + 32))[i];
        uint32_t spec[4] = { 0, 1, window, 2 };   /* X-Resource QueryClientIds: the process id of the window's owner */
        uint8_t *owner = x_request(c, &x_resource, 4, spec, sizeof spec, 0);
        if (owner && *(uint32_t *)(owner + 8) > 0 && *(uint32_t *)(owner + 40) == 4 &&
            *(uint32_t *)(owner + 44) == (uint32_t)getpid()) {
            uint32_t send[11] = { 0, window, 0, 33 | 32 << 8, window, *(uint32_t *)(atom + 8),
                                  0, msg, (uint32_t)wparam, (uint32_t)lparam, 0 };   /* SendEvent: a ClientMessage */
            x_request(c, NULL, 25, send, sizeof send, 1);
            sent++;
        }
        free(owner);
    }
    free(atom);
    free(tree);
    x_flush(c);
    x_close(c);
    return sent > 0;
}

/* ReleaseCapture, SendMessage: 034's borderless setup dialog drags itself with WM_SYSCOMMAND SC_MOVE|HTCAPTION. No
   capture is held here and Mono's windows are not moved from here; the message is left unhandled (0). */
int32_t ReleaseCapture(void) { return 1; }
int32_t SendMessage(intptr_t hwnd, int32_t msg, int32_t wparam, int32_t lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
