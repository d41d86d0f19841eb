/* Stand-in for the Windows system library kernel32.dll, which Linux does not have.
   Only the functions the code calls: GetTickCount64 (milliseconds of CLOCK_MONOTONIC,
   which like the Windows count starts near boot and never goes back). */
#include <stdint.h>
#include <time.h>

uint64_t GetTickCount64(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u;
}
