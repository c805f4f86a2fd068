/*
 * stubs/kernel32: a small native stand-in for the Windows kernel32 functions that
 * EVDEFEN.Base.NativeMethods declares, so the shared-memory queue (MemClass, CirQueueClass,
 * SharedMemClass) and PerformanceClass run under Mono on Linux. It is not Windows: only the
 * calls the code makes, with the behaviour its callers rely on.
 *
 * Every named object lives in one POSIX shared-memory table guarded by one robust,
 * process-shared mutex; whenever an object changes, a shared counter is bumped and every
 * waiter is woken through a futex on it (a process that dies while waiting leaves nothing
 * behind, unlike a process-shared condition variable). An object records which processes
 * hold handles to it: it goes with the last CloseHandle, or when every process that held it
 * has died. File mappings are shared-memory segments of their own. errno carries the Windows
 * last-error value (Mono hands it to Marshal.GetLastWin32Error).
 */
#define _GNU_SOURCE
#include <errno.h>
#include <limits.h>
#include <linux/futex.h>
#include <fcntl.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/file.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <sys/syscall.h>
#include <time.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_PARAMETER 87
#define ERROR_ALREADY_EXISTS 183
#define ERROR_NOT_OWNER 288
#define WAIT_OBJECT_0 0
#define WAIT_ABANDONED_0 128
#define WAIT_TIMEOUT 258
#define WAIT_FAILED (-1)
#define INFINITE (-1)

#define MAX_OBJECTS 512
#define MAX_HOLDERS 32
#define MAX_NAME 200
#define MAX_HANDLES 4096
#define MAX_VIEWS 1024
#define TABLE_MAGIC 0x4b333203u

enum kind { FREE, MUTEX, EVENT, MAPPING };

typedef struct { pid_t pid; int count; } holder;

typedef struct {
    int kind;
    unsigned serial;
    char name[MAX_NAME];
    holder holders[MAX_HOLDERS];
    /* mutex */
    pid_t owner_pid, owner_tid;
    int recursion;
    /* event */
    int manual_reset, signaled;
    /* mapping */
    long long size;
} object;

typedef struct {
    unsigned magic;
    unsigned next_serial;
    pthread_mutex_t guard;
    unsigned changed;
    object objects[MAX_OBJECTS];
} table;

typedef struct { int used; int index; unsigned serial; } handle_slot;
typedef struct { void *addr; size_t len; } view;

static table *T;
static handle_slot handles[MAX_HANDLES];
static view views[MAX_VIEWS];
static pthread_once_t once = PTHREAD_ONCE_INIT;

int CloseHandle(intptr_t handle);

static pid_t tid(void) { return (pid_t)syscall(SYS_gettid); }
static int alive(pid_t pid) { return pid > 0 && (kill(pid, 0) == 0 || errno != ESRCH); }

static void attach(void)
{
    char path[64];
    snprintf(path, sizeof path, "/evdefen_kernel32_%u", (unsigned)getuid());
    int fd = shm_open(path, O_RDWR | O_CREAT, 0600);
    if (fd < 0) return;
    flock(fd, LOCK_EX);
    struct stat st;
    fstat(fd, &st);
    if (st.st_size < (off_t)sizeof(table)) ftruncate(fd, sizeof(table));
    table *t = mmap(NULL, sizeof(table), PROT_READ | PROT_WRITE, MAP_SHARED, fd, 0);
    if (t != MAP_FAILED && t->magic != TABLE_MAGIC) {
        memset(t, 0, sizeof *t);
        pthread_mutexattr_t ma;
        pthread_mutexattr_init(&ma);
        pthread_mutexattr_setpshared(&ma, PTHREAD_PROCESS_SHARED);
        pthread_mutexattr_setrobust(&ma, PTHREAD_MUTEX_ROBUST);
        pthread_mutex_init(&t->guard, &ma);
        t->next_serial = 1;
        t->magic = TABLE_MAGIC;
    }
    flock(fd, LOCK_UN);
    close(fd);
    if (t != MAP_FAILED) T = t;
}

static int lock(void)
{
    pthread_once(&once, attach);
    if (!T) return 0;
    if (pthread_mutex_lock(&T->guard) == EOWNERDEAD) pthread_mutex_consistent(&T->guard);
    return 1;
}

static void unlock(void) { pthread_mutex_unlock(&T->guard); }

/* Tells every waiter, in any process, that an object has changed. */
static void changed(void)
{
    __atomic_add_fetch(&T->changed, 1, __ATOMIC_SEQ_CST);
    syscall(SYS_futex, &T->changed, FUTEX_WAKE, INT_MAX, NULL, NULL, 0);
}

static void mapping_path(char *buf, size_t n, object *o)
{
    snprintf(buf, n, "/evdefen_kernel32_%u_map%u", (unsigned)getuid(), o->serial);
}

/* Drops the holders that have died; frees the object when nobody holds it any more. */
static void prune(object *o)
{
    int held = 0;
    for (int i = 0; i < MAX_HOLDERS; i++) {
        if (o->holders[i].count > 0 && !alive(o->holders[i].pid)) o->holders[i].count = 0;
        held += o->holders[i].count;
    }
    if (o->kind != FREE && held == 0) {
        if (o->kind == MAPPING) {
            char path[96];
            mapping_path(path, sizeof path, o);
            shm_unlink(path);
        }
        memset(o, 0, sizeof *o);
    }
}

static int hold(object *o, int delta)
{
    pid_t me = getpid();
    int spare = -1;
    for (int i = 0; i < MAX_HOLDERS; i++) {
        if (o->holders[i].count > 0 && o->holders[i].pid == me) {
            o->holders[i].count += delta;
            return 1;
        }
        if (o->holders[i].count == 0 && spare < 0) spare = i;
    }
    if (delta < 0 || spare < 0) return 0;
    o->holders[spare].pid = me;
    o->holders[spare].count = delta;
    return 1;
}

static object *find(const char *name)
{
    if (!name || !*name) return NULL;
    for (int i = 0; i < MAX_OBJECTS; i++) {
        object *o = &T->objects[i];
        if (o->kind != FREE && strncmp(o->name, name, MAX_NAME - 1) == 0) {
            prune(o);
            if (o->kind != FREE) return o;
        }
    }
    return NULL;
}

static object *fresh(int kind, const char *name)
{
    for (int pass = 0; pass < 2; pass++)
        for (int i = 0; i < MAX_OBJECTS; i++) {
            object *o = &T->objects[i];
            if (pass == 1 && o->kind != FREE) prune(o);
            if (o->kind == FREE) {
                o->kind = kind;
                o->serial = T->next_serial++;
                if (name) strncpy(o->name, name, MAX_NAME - 1);
                return o;
            }
        }
    return NULL;
}

static intptr_t new_handle(object *o)
{
    for (int h = 0; h < MAX_HANDLES; h++)
        if (!handles[h].used) {
            handles[h].used = 1;
            handles[h].index = (int)(o - T->objects);
            handles[h].serial = o->serial;
            hold(o, 1);
            return (intptr_t)(h + 1) * 4;
        }
    return 0;
}

static object *lookup(intptr_t handle)
{
    intptr_t h = handle / 4 - 1;
    if (handle % 4 || h < 0 || h >= MAX_HANDLES || !handles[h].used) return NULL;
    object *o = &T->objects[handles[h].index];
    return o->serial == handles[h].serial ? o : NULL;
}

/* Creates a named object, or opens it when it exists (ERROR_ALREADY_EXISTS). */
static intptr_t create(int kind, const char *name, object **made)
{
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
    int err = 0;
    object *o = find(name);
    *made = NULL;
    if (o && o->kind != kind) { unlock(); errno = ERROR_INVALID_HANDLE; return 0; }
    if (o) err = ERROR_ALREADY_EXISTS;
    else if ((o = fresh(kind, name))) *made = o;
    intptr_t h = o ? new_handle(o) : 0;
    if (!h) { if (*made) memset(o, 0, sizeof *o); *made = NULL; err = ERROR_NOT_ENOUGH_MEMORY; }
    unlock();
    errno = err;
    return h;
}

static intptr_t open_named(int kind, const char *name)
{
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
    object *o = find(name);
    intptr_t h = (o && o->kind == kind) ? new_handle(o) : 0;
    unlock();
    errno = h ? 0 : ERROR_FILE_NOT_FOUND;
    return h;
}

intptr_t CreateMutex(void *attributes, int initial_owner, const char *name)
{
    object *made;
    intptr_t h = create(MUTEX, name, &made);
    if (made && initial_owner) {
        int err = errno;
        lock();
        made->owner_pid = getpid();
        made->owner_tid = tid();
        made->recursion = 1;
        unlock();
        errno = err;
    }
    return h;
}

intptr_t CreateEvent(void *attributes, int manual_reset, int initial_state, const char *name)
{
    object *made;
    intptr_t h = create(EVENT, name, &made);
    if (made) {
        int err = errno;
        lock();
        made->manual_reset = manual_reset;
        made->signaled = initial_state;
        unlock();
        errno = err;
    }
    return h;
}

intptr_t OpenMutex(int access, int inherit, const char *name) { return open_named(MUTEX, name); }
intptr_t OpenEvent(int access, int inherit, const char *name) { return open_named(EVENT, name); }

static int change(intptr_t handle, int kind, int what)
{
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
    object *o = lookup(handle);
    int err = 0;
    if (!o || o->kind != kind) err = ERROR_INVALID_HANDLE;
    else if (kind == EVENT) o->signaled = what;
    else if (o->owner_pid != getpid() || o->owner_tid != tid() || o->recursion == 0) err = ERROR_NOT_OWNER;
    else if (--o->recursion == 0) o->owner_pid = o->owner_tid = 0;
    if (!err) changed();
    unlock();
    errno = err;
    return err == 0;
}

int SetEvent(intptr_t handle) { return change(handle, EVENT, 1); }
int ResetEvent(intptr_t handle) { return change(handle, EVENT, 0); }
int ReleaseMutex(intptr_t handle) { return change(handle, MUTEX, 0); }

/* Takes the object if it is signalled: 0 taken, 1 taken after its owner died, -1 not signalled. */
static int try_take(object *o)
{
    if (o->kind == EVENT) {
        if (!o->signaled) return -1;
        if (!o->manual_reset) o->signaled = 0;
        return 0;
    }
    if (o->kind != MUTEX) return -1;
    pid_t me = getpid(), t = tid();
    int abandoned = 0;
    if (o->recursion > 0 && o->owner_pid == me && o->owner_tid == t) { o->recursion++; return 0; }
    if (o->recursion > 0 && !alive(o->owner_pid)) abandoned = 1;
    else if (o->recursion > 0) return -1;
    o->owner_pid = me;
    o->owner_tid = t;
    o->recursion = 1;
    return abandoned;
}

int WaitForMultipleObjects(int count, const intptr_t *list, int wait_all, int milliseconds)
{
    if (count <= 0 || !list || wait_all) { errno = ERROR_INVALID_PARAMETER; return WAIT_FAILED; }
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return WAIT_FAILED; }
    struct timespec now, deadline;
    clock_gettime(CLOCK_MONOTONIC, &deadline);
    if (milliseconds != INFINITE) {
        deadline.tv_sec += milliseconds / 1000;
        deadline.tv_nsec += (long)(milliseconds % 1000) * 1000000L;
        if (deadline.tv_nsec >= 1000000000L) { deadline.tv_sec++; deadline.tv_nsec -= 1000000000L; }
    }
    for (;;) {
        for (int i = 0; i < count; i++) {
            object *o = lookup(list[i]);
            if (!o || (o->kind != MUTEX && o->kind != EVENT)) {
                unlock();
                errno = ERROR_INVALID_HANDLE;
                return WAIT_FAILED;
            }
            int got = try_take(o);
            if (got >= 0) {
                unlock();
                errno = 0;
                return (got ? WAIT_ABANDONED_0 : WAIT_OBJECT_0) + i;
            }
        }
        clock_gettime(CLOCK_MONOTONIC, &now);
        if (milliseconds != INFINITE &&
            (now.tv_sec > deadline.tv_sec || (now.tv_sec == deadline.tv_sec && now.tv_nsec >= deadline.tv_nsec))) {
            unlock();
            errno = 0;
            return WAIT_TIMEOUT;
        }
        /* Wake at least every 100 ms to notice a mutex owner that has died. */
        struct timespec slice = now;
        slice.tv_nsec += 100000000L;
        if (slice.tv_nsec >= 1000000000L) { slice.tv_sec++; slice.tv_nsec -= 1000000000L; }
        if (milliseconds != INFINITE &&
            (deadline.tv_sec < slice.tv_sec || (deadline.tv_sec == slice.tv_sec && deadline.tv_nsec < slice.tv_nsec)))
            slice = deadline;
        struct timespec rest = { slice.tv_sec - now.tv_sec, slice.tv_nsec - now.tv_nsec };
        if (rest.tv_nsec < 0) { rest.tv_sec--; rest.tv_nsec += 1000000000L; }
        unsigned seen = __atomic_load_n(&T->changed, __ATOMIC_SEQ_CST);
        unlock();
        syscall(SYS_futex, &T->changed, FUTEX_WAIT, seen, &rest, NULL, 0);
        lock();
    }
}

int WaitForSingleObject(intptr_t handle, int milliseconds)
{
    return WaitForMultipleObjects(1, &handle, 0, milliseconds);
}

intptr_t CreateFileMapping(intptr_t file, void *attributes, int protect, int size_high, int size_low, const char *name)
{
    long long size = ((long long)(unsigned)size_high << 32) | (unsigned)size_low;
    if (size <= 0) { errno = ERROR_INVALID_PARAMETER; return 0; }
    object *made;
    intptr_t h = create(MAPPING, name, &made);
    if (made) {
        int err = errno;
        char path[96];
        lock();
        made->size = size;
        mapping_path(path, sizeof path, made);
        int fd = shm_open(path, O_RDWR | O_CREAT | O_TRUNC, 0600);
        int ok = fd >= 0 && ftruncate(fd, size) == 0;
        if (fd >= 0) close(fd);
        unlock();
        if (!ok) { CloseHandle(h); errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
        errno = err;
    }
    return h;
}

intptr_t OpenFileMapping(int access, int inherit, const char *name) { return open_named(MAPPING, name); }

void *MapViewOfFile(intptr_t mapping, int access, int offset_high, int offset_low, int bytes)
{
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return NULL; }
    object *o = lookup(mapping);
    void *p = NULL;
    int err = ERROR_INVALID_HANDLE;
    if (o && o->kind == MAPPING) {
        char path[96];
        long long offset = ((long long)(unsigned)offset_high << 32) | (unsigned)offset_low;
        size_t len = bytes ? (size_t)bytes : (size_t)(o->size - offset);
        mapping_path(path, sizeof path, o);
        int fd = shm_open(path, O_RDWR, 0600);
        err = ERROR_NOT_ENOUGH_MEMORY;
        if (fd >= 0) {
            p = mmap(NULL, len, PROT_READ | PROT_WRITE, MAP_SHARED, fd, offset);
            close(fd);
            if (p == MAP_FAILED) p = NULL;
        }
        for (int i = 0; p && i < MAX_VIEWS; i++)
            if (!views[i].addr) { views[i].addr = p; views[i].len = len; err = 0; break; }
        if (p && err) { munmap(p, len); p = NULL; }
    }
    unlock();
    errno = err;
    return p;
}

int UnmapViewOfFile(void *address)
{
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
    int err = ERROR_INVALID_PARAMETER;
    for (int i = 0; i < MAX_VIEWS; i++)
        if (address && views[i].addr == address) {
            munmap(address, views[i].len);
            views[i].addr = NULL;
            err = 0;
            break;
        }
    unlock();
    errno = err;
    return err == 0;
}

int CloseHandle(intptr_t handle)
{
    if (!lock()) { errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
    object *o = lookup(handle);
    if (!o) { unlock(); errno = ERROR_INVALID_HANDLE; return 0; }
    handles[handle / 4 - 1].used = 0;
    hold(o, -1);
    prune(o);
    changed();
    unlock();
    errno = 0;
    return 1;
}

int QueryPerformanceCounter(long long *value)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *value = (long long)ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}

int QueryPerformanceFrequency(long long *value)
{
    *value = 1000000000LL;
    return 1;
}
