/* Stand-in for the product's native support library atssupport.dll, which is not in the
   repository. Only the functions the code calls:
     galvefenGetTotalDiskSpace, galvefenGetFreeDiskSpace (DiskSpaceChecker): size and free
       space (bytes available to this user) of the volume holding a path, from statvfs;
       -1 when no part of the path exists;
     atsTerminateProcessID (updater): ends a process at once (SIGKILL), as TerminateProcess does;
     atsSetLocalTime (server clock sync): sets the system clock from a local date and time.
   The last two answer like Windows BOOL calls: non-zero on success, 0 on failure (e.g. no
   permission to signal the process or to set the clock). */
#include <errno.h>
#include <signal.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/statvfs.h>
#include <sys/types.h>
#include <time.h>

/* The code passes Windows paths (backslashes, maybe a drive letter) to a folder that may not
   exist yet: use '/' separators, drop "X:", and go up until a part of the path exists. */
static int volumeinfo(const char *path, struct statvfs *info)
{
    char *p, *cut;
    size_t len;
    int rc = -1;
    if (path == NULL || path[0] == 0) return -1;
    if (((path[0] | 32) >= 'a' && (path[0] | 32) <= 'z') && path[1] == ':') path += 2;
    p = strdup(path[0] ? path : "/");
    if (p == NULL) return -1;
    for (cut = p; *cut; cut++) if (*cut == '\\') *cut = '/';
    for (;;) {
        if (statvfs(p, info) == 0) { rc = 0; break; }
        if ((errno != ENOENT && errno != ENOTDIR) || strcmp(p, "/") == 0 || strcmp(p, ".") == 0) break;
        len = strlen(p);
        while (len > 1 && p[len - 1] == '/') p[--len] = 0;
        cut = strrchr(p, '/');
        if (cut == NULL) strcpy(p, ".");
        else cut[cut == p ? 1 : 0] = 0;
    }
    free(p);
    return rc;
}

int64_t galvefenGetTotalDiskSpace(const char *path)
{
    struct statvfs info;
    if (volumeinfo(path, &info) != 0) return -1;
    return (int64_t)info.f_blocks * (int64_t)info.f_frsize;
}

int64_t galvefenGetFreeDiskSpace(const char *path)
{
    struct statvfs info;
    if (volumeinfo(path, &info) != 0) return -1;
    return (int64_t)info.f_bavail * (int64_t)info.f_frsize;
}

int atsTerminateProcessID(int id)
{
    if (id <= 0) return 0;
    return kill((pid_t)id, SIGKILL) == 0;
}

int atsSetLocalTime(int year, int month, int day, int hour, int minute, int second, int millisecond)
{
    struct tm local;
    struct timespec ts;
    time_t t;
    if (year < 1601 || month < 1 || month > 12 || day < 1 || day > 31 || hour < 0 || hour > 23 ||
        minute < 0 || minute > 59 || second < 0 || second > 59 || millisecond < 0 || millisecond > 999)
        return 0;
    memset(&local, 0, sizeof local);
    local.tm_year = year - 1900;
    local.tm_mon = month - 1;
    local.tm_mday = day;
    local.tm_hour = hour;
    local.tm_min = minute;
    local.tm_sec = second;
    local.tm_isdst = -1;
    t = mktime(&local);
    if (t == (time_t)-1 || local.tm_mday != day) return 0;
    ts.tv_sec = t;
    ts.tv_nsec = (long)millisecond * 1000000L;
    return clock_settime(CLOCK_REALTIME, &ts) == 0;
}
