/* Stand-in for the Windows multimedia timer library winmm.dll, which Linux does not have.
   Only the functions the code calls: timeGetDevCaps, timeBeginPeriod, timeEndPeriod,
   timeGetTime, timeSetEvent, timeKillEvent. Time comes from CLOCK_MONOTONIC; each event
   set with timeSetEvent runs on its own thread and calls back once or periodically. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <time.h>

#define TIME_PERIODIC 1

typedef struct { uint32_t wPeriodMin, wPeriodMax; } TIMECAPS;
typedef void (*TIMECALLBACK)(uint32_t id, uint32_t msg, intptr_t user, intptr_t dw1, intptr_t dw2);

typedef struct timer {
    uint32_t id, delay, periodic;
    TIMECALLBACK proc;
    intptr_t user;
    volatile int stop;
    pthread_t thread;
    struct timer *next;
} timer;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static timer *timers;
static uint32_t nextid = 1;

uint32_t timeGetDevCaps(TIMECAPS *caps, uint32_t size)
{
    if (caps == NULL || size < sizeof(TIMECAPS)) return 97; /* TIMERR_NOCANDO */
    caps->wPeriodMin = 1;
    caps->wPeriodMax = 1000000;
    return 0;
}

uint32_t timeBeginPeriod(uint32_t period) { return period == 0 ? 97 : 0; }
uint32_t timeEndPeriod(uint32_t period) { return period == 0 ? 97 : 0; }

uint32_t timeGetTime(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)((uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u);
}

static void *run(void *arg)
{
    timer *t = arg;
    struct timespec due;
    clock_gettime(CLOCK_MONOTONIC, &due);
    do {
        due.tv_sec += t->delay / 1000;
        due.tv_nsec += (long)(t->delay % 1000) * 1000000L;
        if (due.tv_nsec >= 1000000000L) { due.tv_sec++; due.tv_nsec -= 1000000000L; }
        while (clock_nanosleep(CLOCK_MONOTONIC, TIMER_ABSTIME, &due, NULL) != 0) {}
        if (t->stop) break;
        t->proc(t->id, 0, t->user, 0, 0);
    } while (t->periodic && !t->stop);
    return NULL;
}

uint32_t timeSetEvent(uint32_t delay, uint32_t resolution, TIMECALLBACK proc, intptr_t user, uint32_t flags)
{
    (void)resolution;
    if (proc == NULL || delay == 0) return 0;
    timer *t = calloc(1, sizeof(timer));
    if (t == NULL) return 0;
    t->delay = delay;
    t->periodic = (flags & TIME_PERIODIC) != 0;
    t->proc = proc;
    t->user = user;
    pthread_mutex_lock(&lock);
    t->id = nextid++;
    t->next = timers;
    timers = t;
    pthread_mutex_unlock(&lock);
    if (pthread_create(&t->thread, NULL, run, t) != 0) {
        pthread_mutex_lock(&lock);
        timers = t->next;
        pthread_mutex_unlock(&lock);
        free(t);
        return 0;
    }
    return t->id;
}

uint32_t timeKillEvent(uint32_t id)
{
    timer **p, *t = NULL;
    pthread_mutex_lock(&lock);
    for (p = &timers; *p != NULL; p = &(*p)->next) {
        if ((*p)->id == id) { t = *p; *p = t->next; break; }
    }
    pthread_mutex_unlock(&lock);
    if (t == NULL) return 97;
    t->stop = 1;
    if (pthread_equal(t->thread, pthread_self())) pthread_detach(t->thread);
    else pthread_join(t->thread, NULL);
    free(t);
    return 0;
}
