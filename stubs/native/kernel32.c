/* Stand-in for the Windows kernel library (kernel32.dll): the functions that the parts import. */
#include <stdint.h>
#include <time.h>
#include <unistd.h>
#include <sys/syscall.h>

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
