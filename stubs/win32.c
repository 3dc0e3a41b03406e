/* Stand-in for the Windows DLLs kernel32 and user32, which are not to be had here: the build
   compiles it into libkernel32.so and libuser32.so, which Mono loads for the module's Declare
   statements. Only the functions src/modInit15.vb calls. The window manager is the host, so the
   cursor and window-long calls only keep their values. */
#include <errno.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define TIMERS 64
#define NEVER 0x7fffffffffffffffLL

static struct { int open; char name[260]; long long due; } timers[TIMERS];

static long long now_ticks(void) /* 100 ns ticks since 1601, as a FILETIME counts */
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    return (ts.tv_sec + 11644473600LL) * 10000000LL + ts.tv_nsec / 100;
}

int GetComputerNameA(char *buffer, int *size)
{
    char host[256] = "";
    gethostname(host, sizeof host - 1);
    int length = (int)strlen(host);
    if (length >= *size) { *size = length + 1; errno = 111; return 0; }
    memcpy(buffer, host, length + 1);
    *size = length;
    return 1;
}

void Sleep(unsigned int ms)
{
    struct timespec ts = { ms / 1000, (ms % 1000) * 1000000L };
    nanosleep(&ts, NULL);
}

int CreateWaitableTimerA(int attributes, int manualReset, const char *name)
{
    int i, free = 0;
    for (i = 1; i < TIMERS; i++) {
        if (timers[i].open && name && *name && strcmp(timers[i].name, name) == 0) {
            timers[i].open++;
            errno = 183; /* ERROR_ALREADY_EXISTS */
            return i;
        }
        if (!timers[i].open && !free) free = i;
    }
    errno = free ? 0 : 8; /* ERROR_NOT_ENOUGH_MEMORY */
    if (!free) return 0;
    timers[free].open = 1;
    timers[free].due = NEVER;
    strncpy(timers[free].name, name ? name : "", sizeof timers[free].name - 1);
    return free;
}

int SetWaitableTimer(int timer, const long long *dueTime, int period, int routine, int arg, int resume)
{
    if (timer <= 0 || timer >= TIMERS || !timers[timer].open) { errno = 6; return 0; } /* ERROR_INVALID_HANDLE */
    timers[timer].due = *dueTime < 0 ? now_ticks() - *dueTime : *dueTime;
    errno = 0;
    return 1;
}

int CloseHandle(int handle)
{
    if (handle <= 0 || handle >= TIMERS || !timers[handle].open) { errno = 6; return 0; }
    timers[handle].open--;
    errno = 0;
    return 1;
}

/* Returns 0 (WAIT_OBJECT_0) once a timer is due; else sleeps a slice of at most 50 ms and returns
   nCount (input may be waiting), so that the caller's DoEvents keeps its windows working. */
int MsgWaitForMultipleObjects(int nCount, const int *handles, int waitAll, unsigned int ms, int wakeMask)
{
    long long wait = NEVER;
    int i;
    for (i = 0; i < nCount; i++) {
        int h = handles[i];
        long long left = (h > 0 && h < TIMERS && timers[h].open) ? timers[h].due - now_ticks() : NEVER;
        if (left <= 0) return i;
        if (left < wait) wait = left;
    }
    if (wait > 500000) wait = 500000;
    if (ms != 0xffffffffu && wait > ms * 10000LL) { Sleep(ms); return 0x102; } /* WAIT_TIMEOUT */
    Sleep((unsigned int)((wait + 9999) / 10000));
    return nCount;
}

/* The values SetClassLongA and SetWindowLongA keep, per window (or its class) and index. */
static struct { int kind, hwnd, index, value; } longs[256];

static int *long_slot(int kind, int hwnd, int index)
{
    int i;
    for (i = 0; i < 256 && longs[i].kind; i++)
        if (longs[i].kind == kind && longs[i].hwnd == hwnd && longs[i].index == index) return &longs[i].value;
    if (i == 256) return NULL;
    longs[i].kind = kind; longs[i].hwnd = hwnd; longs[i].index = index;
    return &longs[i].value;
}

static int set_long(int kind, int hwnd, int index, int value)
{
    int *slot = long_slot(kind, hwnd, index), old;
    if (!slot) { errno = 8; return 0; }
    old = *slot;
    *slot = value;
    errno = 0;
    return old;
}

int LoadCursorA(int instance, int cursorName) { errno = 0; return cursorName; }
int SetClassLongA(int hwnd, int index, int value) { return set_long(1, hwnd, index, value); }
int SetWindowLongA(int hwnd, int index, int value) { return set_long(2, hwnd, index, value); }

int GetWindowLongA(int hwnd, int index)
{
    int *slot = long_slot(2, hwnd, index);
    errno = 0;
    return slot ? *slot : 0;
}
