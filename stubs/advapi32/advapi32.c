/* Stand-in for the Windows service-control functions of advapi32.dll, which Linux does not have.
   Only the functions the code calls (ServiceInstallerHelper): OpenSCManagerA, OpenServiceA,
   CloseServiceHandle, ChangeServiceConfig2A. There is no service control manager here, so the
   handles only stand for what was opened (manager or service, with the access asked for):
   they open and close, a closed or foreign handle is refused, and ChangeServiceConfig2A checks
   its handle, access right and arguments as Windows does but stores nothing (services run under
   mono-service, which keeps no failure actions). Results are Windows-style: a handle or NULL,
   non-zero or 0, with the Win32 error code left in errno (Mono reads it for SetLastError). */
#include <errno.h>
#include <pthread.h>
#include <stdint.h>

#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INVALID_LEVEL 124
#define ERROR_INVALID_NAME 123

#define SC_MANAGER_CONNECT 0x1
#define SERVICE_CHANGE_CONFIG 0x2
#define SERVICE_START 0x10
#define SERVICE_CONFIG_DESCRIPTION 1
#define SERVICE_CONFIG_FAILURE_ACTIONS 2
#define SC_ACTION_RESTART 1
#define SC_ACTION_RUN_COMMAND 3

typedef struct { int32_t type; uint32_t delay; } SC_ACTION;
typedef struct {
    uint32_t dwResetPeriod;
    char *lpRebootMsg;
    char *lpCommand;
    uint32_t cActions;
    SC_ACTION *lpsaActions;
} SERVICE_FAILURE_ACTIONSA;

enum { FREE = 0, MANAGER, SERVICE };
typedef struct { int kind; uint32_t access; } schandle;

#define MAXHANDLES 64
static schandle handles[MAXHANDLES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static schandle *openhandle(int kind, uint32_t access)
{
    schandle *h = NULL;
    int i;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAXHANDLES; i++)
        if (handles[i].kind == FREE) { h = &handles[i]; h->kind = kind; h->access = access; break; }
    pthread_mutex_unlock(&lock);
    if (h == NULL) errno = ERROR_NOT_ENOUGH_MEMORY;
    return h;
}

/* A handle is one of ours, still open and of the kind asked for (FREE = either kind). */
static schandle *checkhandle(void *handle, int kind)
{
    uintptr_t offset = (uintptr_t)handle - (uintptr_t)handles;
    schandle *h = handle;
    if ((uintptr_t)handle < (uintptr_t)handles || offset >= sizeof handles || offset % sizeof(schandle) != 0 ||
        h->kind == FREE || (kind != FREE && h->kind != kind)) {
        errno = ERROR_INVALID_HANDLE;
        return NULL;
    }
    return h;
}

void *OpenSCManagerA(const char *machine, const char *database, uint32_t access)
{
    if (machine != NULL && machine[0] != 0) { errno = ERROR_INVALID_NAME; return NULL; }
    return openhandle(MANAGER, access | SC_MANAGER_CONNECT);
}

void *OpenServiceA(void *manager, const char *name, uint32_t access)
{
    void *h;
    pthread_mutex_lock(&lock);
    h = checkhandle(manager, MANAGER);
    pthread_mutex_unlock(&lock);
    if (h == NULL) return NULL;
    if (name == NULL || name[0] == 0) { errno = ERROR_INVALID_NAME; return NULL; }
    return openhandle(SERVICE, access);
}

int CloseServiceHandle(void *handle)
{
    schandle *h;
    pthread_mutex_lock(&lock);
    h = checkhandle(handle, FREE);
    if (h != NULL) h->kind = FREE;
    pthread_mutex_unlock(&lock);
    return h != NULL;
}

int ChangeServiceConfig2A(void *service, uint32_t level, void *info)
{
    schandle *h;
    uint32_t access = 0;
    SERVICE_FAILURE_ACTIONSA *actions = info;
    uint32_t i;
    pthread_mutex_lock(&lock);
    h = checkhandle(service, SERVICE);
    if (h != NULL) access = h->access;
    pthread_mutex_unlock(&lock);
    if (h == NULL) return 0;
    if (!(access & SERVICE_CHANGE_CONFIG)) { errno = ERROR_ACCESS_DENIED; return 0; }
    if (level != SERVICE_CONFIG_DESCRIPTION && level != SERVICE_CONFIG_FAILURE_ACTIONS) {
        errno = ERROR_INVALID_LEVEL;
        return 0;
    }
    if (info == NULL) { errno = ERROR_INVALID_PARAMETER; return 0; }
    if (level == SERVICE_CONFIG_FAILURE_ACTIONS) {
        if (actions->cActions > 0 && actions->lpsaActions == NULL) { errno = ERROR_INVALID_PARAMETER; return 0; }
        for (i = 0; i < actions->cActions; i++) {
            if (actions->lpsaActions[i].type < 0 || actions->lpsaActions[i].type > SC_ACTION_RUN_COMMAND) {
                errno = ERROR_INVALID_PARAMETER;
                return 0;
            }
            /* Windows asks for SERVICE_START before it takes a restart action. */
            if (actions->lpsaActions[i].type == SC_ACTION_RESTART && !(access & SERVICE_START)) {
                errno = ERROR_ACCESS_DENIED;
                return 0;
            }
        }
    }
    return 1;
}
