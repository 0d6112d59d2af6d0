/*
 * Stand-in for the kernel32 calls that drtemp's SemaphoreInterop declares, for Mono on Linux
 * (mapped by the dllmap in drtemp.dll.config). Semaphores are real, and named ones are shared
 * by name within the process; lstrlenA, RtlMoveMemory and CloseHandle do what they say.
 * It also stands for the USB licence dongle, and none is attached: CreateFileA always fails,
 * so no file handle ever exists and WriteFile and ReadFile fail too.
 * Handles are small numbers (1, 2, ...), since the caller converts them with CInt.
 */
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MAX_HANDLES 256
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 0x102
#define WAIT_FAILED 0xFFFFFFFFu
#define INFINITE_WAIT (-1)

typedef struct semaphore {
    char *name;           /* NULL when unnamed */
    int count, maximum, references;
    pthread_cond_t changed;
} semaphore;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static semaphore *handles[MAX_HANDLES + 1]; /* handle n is handles[n]; 0 is never used */

static semaphore *lookup(intptr_t handle)
{
    return handle > 0 && handle <= MAX_HANDLES ? handles[handle] : NULL;
}

intptr_t CreateSemaphoreA(int attributes, int initial, int maximum, const char *name)
{
    semaphore *s = NULL;
    intptr_t handle = 0, n;
    (void)attributes;
    if (maximum <= 0 || initial < 0 || initial > maximum)
        return 0;
    pthread_mutex_lock(&lock);
    for (n = 1; n <= MAX_HANDLES && !handle; n++)
        if (!handles[n])
            handle = n;
    if (name && *name)
        for (n = 1; n <= MAX_HANDLES && !s; n++)
            if (handles[n] && handles[n]->name && strcmp(handles[n]->name, name) == 0)
                s = handles[n];
    if (handle && !s) {
        s = calloc(1, sizeof *s);
        s->name = name && *name ? strdup(name) : NULL;
        s->count = initial;
        s->maximum = maximum;
        pthread_cond_init(&s->changed, NULL);
    }
    if (handle) {
        s->references++;
        handles[handle] = s;
    }
    pthread_mutex_unlock(&lock);
    return handle;
}

unsigned int WaitForSingleObject(intptr_t handle, int milliseconds)
{
    unsigned int result = WAIT_OBJECT_0;
    struct timespec until;
    semaphore *s;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec += milliseconds / 1000;
    until.tv_nsec += (long)(milliseconds % 1000) * 1000000L;
    if (until.tv_nsec >= 1000000000L) {
        until.tv_sec++;
        until.tv_nsec -= 1000000000L;
    }
    pthread_mutex_lock(&lock);
    s = lookup(handle);
    if (!s)
        result = WAIT_FAILED;
    while (s && s->count == 0 && result == WAIT_OBJECT_0) {
        if (milliseconds == INFINITE_WAIT)
            pthread_cond_wait(&s->changed, &lock);
        else if (pthread_cond_timedwait(&s->changed, &lock, &until) == ETIMEDOUT)
            result = WAIT_TIMEOUT;
    }
    if (result == WAIT_OBJECT_0)
        s->count--;
    pthread_mutex_unlock(&lock);
    return result;
}

int ReleaseSemaphore(intptr_t handle, int release, int *previous)
{
    int done = 0;
    semaphore *s;
    pthread_mutex_lock(&lock);
    s = lookup(handle);
    if (s && release > 0 && s->count + release <= s->maximum) {
        if (previous)
            *previous = s->count;
        s->count += release;
        pthread_cond_broadcast(&s->changed);
        done = 1;
    }
    pthread_mutex_unlock(&lock);
    return done;
}

int CloseHandle(intptr_t handle)
{
    semaphore *s;
    pthread_mutex_lock(&lock);
    s = lookup(handle);
    if (s) {
        handles[handle] = NULL;
        if (--s->references == 0) {
            pthread_cond_destroy(&s->changed);
            free(s->name);
            free(s);
        }
    }
    pthread_mutex_unlock(&lock);
    return s != NULL;
}

int lstrlenA(const char *text)
{
    return text ? (int)strlen(text) : 0;
}

void RtlMoveMemory(void *destination, const void *source, int length)
{
    if (length > 0)
        memmove(destination, source, (size_t)length);
}

/* No dongle is attached: the device cannot be opened, whatever the path. */
intptr_t CreateFileA(const char *path, int access, int share, int security, int disposition, int flags, int template_file)
{
    (void)path; (void)access; (void)share; (void)security; (void)disposition; (void)flags; (void)template_file;
    return -1; /* INVALID_HANDLE_VALUE */
}

int WriteFile(intptr_t handle, const void *buffer, int length, int *written, int overlapped)
{
    (void)handle; (void)buffer; (void)length; (void)overlapped;
    if (written)
        *written = 0;
    return 0;
}

int ReadFile(intptr_t handle, void *buffer, int length, int *read, int overlapped)
{
    (void)handle; (void)buffer; (void)length; (void)overlapped;
    if (read)
        *read = 0;
    return 0;
}
