/* Stand-in for the Windows system library kernel32.dll, which Linux does not have.
   Only the functions the code calls: GetTickCount64 (milliseconds of CLOCK_MONOTONIC,
   which like the Windows count starts near boot and never goes back); SetErrorMode and
   SetPriorityClass (the service at start), described below. */
#include <stdint.h>
#include <time.h>

uint64_t GetTickCount64(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u;
}

/* SetErrorMode: Windows' error-box mode of the process. Linux shows no such boxes: the mode is
   only kept, and the earlier one handed back, as Windows does. */
static unsigned int errormode;

unsigned int SetErrorMode(unsigned int mode)
{
    unsigned int old = errormode;
    errormode = mode;
    return old;
}

/* SetPriorityClass: the process' scheduling priority. The Windows classes map to nice values
   (REALTIME 0x100 and HIGH 0x80 ask for more than a user may have: setpriority then fails and
   the call answers 0, as Windows does on a refused change). The handle is the caller's own
   process (the code passes Process.GetCurrentProcess().Handle). Linux keeps a nice value per
   thread, so every thread of the process takes it (threads made later inherit it from theirs). */
#include <sys/resource.h>
#include <stdint.h>
#include <stdlib.h>
#include <dirent.h>

int SetPriorityClass(void *process, unsigned int priorityclass)
{
    int nice;
    (void)process;
    switch (priorityclass) {
    case 0x100: nice = -20; break; /* REALTIME_PRIORITY_CLASS */
    case 0x80: nice = -10; break;  /* HIGH_PRIORITY_CLASS */
    case 0x8000: nice = -5; break; /* ABOVE_NORMAL_PRIORITY_CLASS */
    case 0x20: nice = 0; break;    /* NORMAL_PRIORITY_CLASS */
    case 0x4000: nice = 5; break;  /* BELOW_NORMAL_PRIORITY_CLASS */
    case 0x40: nice = 19; break;   /* IDLE_PRIORITY_CLASS */
    default: return 0;
    }
    DIR *tasks = opendir("/proc/self/task");
    if (tasks == NULL) return setpriority(PRIO_PROCESS, 0, nice) == 0;
    int ok = 1;
    struct dirent *entry;
    while ((entry = readdir(tasks)) != NULL) {
        if (entry->d_name[0] == '.') continue;
        if (setpriority(PRIO_PROCESS, (id_t)atoi(entry->d_name), nice) != 0) ok = 0;
    }
    closedir(tasks);
    return ok;
}
