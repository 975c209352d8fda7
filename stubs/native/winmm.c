/* Stand-in for the Windows multimedia library (winmm.dll): the functions that the parts import. */
#include <stdint.h>
#include <time.h>

/* Milliseconds since the machine started, wrapping at 2^32 as a DWORD does; handed back zero-extended, so a
   caller that declares it 64 bits wide reads the same value. */
uint64_t timeGetTime(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint32_t)((uint64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000);
}
