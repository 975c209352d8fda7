/* Stand-in for starshootg.dll, the camera SDK under the StarShootG name: the two guide exports that the StarShootG
   driver imports by its own names. They hand the call to the SDK stand-in (libtoupcam.so, toupcam.c), whose
   camera handle the driver passes. */
#include <dlfcn.h>

static void *sdk(const char *name) { return dlsym(dlopen("libtoupcam.so", RTLD_NOW), name); }

int HandleST4PlusGuide(void *h, int dir, int ms) { return ((int (*)(void *, int, int))sdk("Toupcam_ST4PlusGuide"))(h, dir, ms); }
int HandleST4PlusGuideState(void *h) { return ((int (*)(void *))sdk("Toupcam_ST4PlusGuideState"))(h); }
