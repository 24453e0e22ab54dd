/* Stand-in for the Windows Kernel32 DLL's two performance-counter functions,
 * which cannot be had on this machine. Built into libKernel32.so so that
 * HpTimer's unchanged `Declare ... Lib "Kernel32"` lines load it under Mono.
 * The counter is CLOCK_MONOTONIC in nanoseconds, so its rate is 1,000,000,000 per second. */
#include <stdint.h>
#include <time.h>

int QueryPerformanceCounter(int64_t *count)
{
    struct timespec ts;
    if (count == 0 || clock_gettime(CLOCK_MONOTONIC, &ts) != 0)
        return 0;
    *count = (int64_t)ts.tv_sec * 1000000000 + ts.tv_nsec;
    return 1;
}

int QueryPerformanceFrequency(int64_t *frequency)
{
    if (frequency == 0)
        return 0;
    *frequency = 1000000000;
    return 1;
}
