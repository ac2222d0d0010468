/*
 * Stand-in for winmm.dll's wave functions: a sound card with no sound, for running PetitModem
 * under Mono on a machine without Windows. Build: gcc -shared -fPIC -o libwinmm.so winmm.c
 * -lpthread -ldl; Mono loads it for DllImport("winmm.dll") when its folder is on LD_LIBRARY_PATH.
 *
 * Its devices are CABLES virtual cables. Output device k appends every buffer it plays to the file
 * cable<k>.pcm in the folder named by WINMM_CABLE_DIR (default /tmp): waveOutOpen starts a new file
 * and waveOutClose removes it. Input device k reads that file from its start as it grows, and
 * records silence while nothing new has come. Both run at their format's byte rate. Finished
 * buffers go back as for CALLBACK_WINDOW: MM_WOM_DATA or MM_WIM_DATA posted to the window, wParam
 * the device handle, lParam the WAVEHDR, through Windows Forms' XplatUI.PostMessage, which is
 * called through Mono's embedding API. Reset hands buffers back done without posting them.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define CABLES 4
#define MMSYSERR_NOERROR 0
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_INVALHANDLE 5
#define WAVERR_STILLPLAYING 33
#define WAVERR_UNPREPARED 34
#define WHDR_DONE 1
#define WHDR_PREPARED 2
#define WHDR_INQUEUE 16
#define MM_WOM_DATA 0x3BD
#define MM_WIM_DATA 0x3C0

/* Layouts as MainForm declares them for marshalling. */
typedef struct {
    uint16_t wFormatTag, nChannels;
    uint32_t nSamplesPerSec, nAvgBytesPerSec;
    uint16_t nBlockAlign, wBitsPerSample, cbSize;
} WAVEFORMATEX;

typedef struct WAVEHDR {
    char *lpData;
    uint32_t dwBufferLength, dwBytesRecorded;
    intptr_t dwUser;
    uint32_t dwFlags, dwLoops;
    struct WAVEHDR *lpNext;
    uintptr_t reserved;
} WAVEHDR;

typedef struct {
    int16_t wMid, wPid;
    int32_t vDriverVersion;
    char szPname[32];
    int32_t dwFormats;
    int16_t wChannels, wReserved;
    int32_t dwSupport;
} WAVECAPS;

typedef struct {
    int output, cable, running, started;
    uint32_t byterate;
    intptr_t hwnd;
    WAVEHDR *queue[64];
    int count;
    pthread_t thread;
    pthread_mutex_t lock;
    pthread_cond_t wake;
} Device;

static void cable_path(int cable, char *path, size_t size)
{
    const char *dir = getenv("WINMM_CABLE_DIR");
    snprintf(path, size, "%s/cable%d.pcm", dir ? dir : "/tmp", cable);
}

/* XplatUI.PostMessage(hwnd, msg, wParam, lParam); the device's thread joins the runtime the
 * first time and leaves it when the device closes. Between calls it stays in a GC-safe region:
 * Mono's hybrid suspend would otherwise wait for it, as for managed code, while it sleeps. */
static void post(void **thread, void **cookie, intptr_t hwnd, int32_t msg, void *wparam, void *lparam)
{
    static void *method;
    void *(*root_domain)(void) = dlsym(RTLD_DEFAULT, "mono_get_root_domain");
    void *(*attach)(void *) = dlsym(RTLD_DEFAULT, "mono_thread_attach");
    void *(*invoke)(void *, void *, void **, void **) = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    void *(*enter_safe)(void **) = dlsym(RTLD_DEFAULT, "mono_threads_enter_gc_safe_region_unbalanced");
    void (*leave_safe)(void *, void **) = dlsym(RTLD_DEFAULT, "mono_threads_exit_gc_safe_region_unbalanced");
    if (!root_domain || !attach || !invoke || !enter_safe || !leave_safe)
        return;
    if (!*thread)
        *thread = attach(root_domain());
    else
        leave_safe(*cookie, (void **)&msg);
    if (!method) {
        void *(*image_loaded)(const char *) = dlsym(RTLD_DEFAULT, "mono_image_loaded");
        void *(*class_from_name)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
        void *(*method_from_name)(void *, const char *, int) = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
        void *image = image_loaded("System.Windows.Forms");
        void *klass = image ? class_from_name(image, "System.Windows.Forms", "XplatUI") : NULL;
        method = klass ? method_from_name(klass, "PostMessage", 4) : NULL;
    }
    if (method) {
        void *exc = NULL;
        void *args[] = {&hwnd, &msg, &wparam, &lparam};
        invoke(method, NULL, args, &exc);
    }
    *cookie = enter_safe((void **)&msg);
}

static double now(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

/* Sleeps to the moment t of now()'s clock, again after each signal (the runtime's GC sends some). */
static void sleep_until(double t)
{
    struct timespec ts = {(time_t)t, (long)((t - (time_t)t) * 1e9)};
    while (clock_nanosleep(CLOCK_MONOTONIC, TIMER_ABSTIME, &ts, NULL) == EINTR)
        ;
}

/* Keeps the device at its byte rate: returns when a buffer of len bytes would have finished. */
static void pace(Device *dev, uint32_t len, double *clock)
{
    if (*clock < now() - 0.1)
        *clock = now();
    *clock += (double)len / dev->byterate;
    sleep_until(*clock);
}

/* Input: reads on from pos, reopening the cable when a new one has been started. Silence comes
 * while the cable holds less than two buffers ahead, so a writer a little late leaves no gap;
 * once the writer has closed, the rest comes at once. */
static void record(Device *dev, FILE **file, long *pos, int *streaming, WAVEHDR *hdr)
{
    char path[512];
    struct stat named, opened;
    cable_path(dev->cable, path, sizeof path);
    if (stat(path, &named) == 0 && (!*file || fstat(fileno(*file), &opened) != 0 || opened.st_ino != named.st_ino)) {
        if (*file)
            fclose(*file);
        *file = fopen(path, "rb");
        *pos = 0;
        *streaming = 0;
    }
    long ahead = 0;
    int closed = *file && stat(path, &named) != 0; /* its writer has closed: nothing more comes */
    if (*file && fstat(fileno(*file), &opened) == 0)
        ahead = opened.st_size - *pos;
    if (ahead >= 2 * (long)hdr->dwBufferLength || closed)
        *streaming = 1;
    if (!*streaming || ahead == 0) {
        *streaming = 0;
        memset(hdr->lpData, 0, hdr->dwBufferLength);
        hdr->dwBytesRecorded = hdr->dwBufferLength;
        return;
    }
    fseek(*file, *pos, SEEK_SET);
    hdr->dwBytesRecorded = fread(hdr->lpData, 1, hdr->dwBufferLength, *file);
    *pos += hdr->dwBytesRecorded;
    if (hdr->dwBytesRecorded < hdr->dwBufferLength)
        *streaming = 0;
}

/* A buffer is touched only under the lock and while still queued, so once a reset has returned
 * its caller may free every buffer. Output goes to the cable when the buffer starts playing. */
static void *run(void *arg)
{
    Device *dev = arg;
    char path[512];
    FILE *file = NULL;
    long pos = 0;
    int streaming = 0;
    double clock = 0;
    void *thread = NULL, *cookie = NULL;
    cable_path(dev->cable, path, sizeof path);
    if (dev->output) {
        unlink(path);
        file = fopen(path, "wb");
    }
    pthread_mutex_lock(&dev->lock);
    while (dev->running) {
        if (dev->count == 0 || !dev->started) {
            pthread_cond_wait(&dev->wake, &dev->lock);
            continue;
        }
        WAVEHDR *hdr = dev->queue[0];
        uint32_t len = hdr->dwBufferLength;
        if (dev->output) {
            fwrite(hdr->lpData, 1, len, file);
            fflush(file);
        }
        pthread_mutex_unlock(&dev->lock);
        pace(dev, len, &clock);
        pthread_mutex_lock(&dev->lock);
        if (dev->count == 0 || dev->queue[0] != hdr)
            continue; /* handed back by a reset meanwhile */
        if (!dev->output)
            record(dev, &file, &pos, &streaming, hdr);
        memmove(dev->queue, dev->queue + 1, --dev->count * sizeof dev->queue[0]);
        hdr->dwFlags = (hdr->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
        pthread_mutex_unlock(&dev->lock);
        post(&thread, &cookie, dev->hwnd, dev->output ? MM_WOM_DATA : MM_WIM_DATA, dev, hdr);
        pthread_mutex_lock(&dev->lock);
    }
    pthread_mutex_unlock(&dev->lock);
    if (file)
        fclose(file);
    if (dev->output)
        unlink(path);
    void (*leave_safe)(void *, void **) = dlsym(RTLD_DEFAULT, "mono_threads_exit_gc_safe_region_unbalanced");
    void (*detach)(void *) = dlsym(RTLD_DEFAULT, "mono_thread_detach");
    if (thread) {
        leave_safe(cookie, (void **)&path);
        detach(thread);
    }
    return NULL;
}

static int open_device(Device **handle, int id, const WAVEFORMATEX *fmt, intptr_t hwnd, int output)
{
    if (id == -1)
        id = 0; /* WAVE_MAPPER */
    if (id < 0 || id >= CABLES)
        return MMSYSERR_BADDEVICEID;
    Device *dev = calloc(1, sizeof *dev);
    dev->output = output;
    dev->started = output;
    dev->cable = id;
    dev->byterate = fmt->nAvgBytesPerSec;
    dev->hwnd = hwnd;
    dev->running = 1;
    pthread_mutex_init(&dev->lock, NULL);
    pthread_cond_init(&dev->wake, NULL);
    pthread_create(&dev->thread, NULL, run, dev);
    *handle = dev;
    return MMSYSERR_NOERROR;
}

static int close_device(Device *dev)
{
    if (!dev)
        return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&dev->lock);
    dev->running = 0;
    pthread_cond_signal(&dev->wake);
    pthread_mutex_unlock(&dev->lock);
    pthread_join(dev->thread, NULL);
    free(dev);
    return MMSYSERR_NOERROR;
}

static int queue_buffer(Device *dev, WAVEHDR *hdr)
{
    if (!(hdr->dwFlags & WHDR_PREPARED))
        return WAVERR_UNPREPARED;
    pthread_mutex_lock(&dev->lock);
    hdr->dwFlags = (hdr->dwFlags & ~WHDR_DONE) | WHDR_INQUEUE;
    dev->queue[dev->count++] = hdr;
    pthread_cond_signal(&dev->wake);
    pthread_mutex_unlock(&dev->lock);
    return MMSYSERR_NOERROR;
}

static int reset(Device *dev)
{
    pthread_mutex_lock(&dev->lock);
    for (int i = 0; i < dev->count; i++)
        dev->queue[i]->dwFlags = (dev->queue[i]->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    dev->count = 0;
    if (!dev->output)
        dev->started = 0;
    pthread_mutex_unlock(&dev->lock);
    return MMSYSERR_NOERROR;
}

static int prepare(WAVEHDR *hdr)
{
    hdr->dwFlags = WHDR_PREPARED;
    return MMSYSERR_NOERROR;
}

static int unprepare(WAVEHDR *hdr)
{
    if (hdr->dwFlags & WHDR_INQUEUE)
        return WAVERR_STILLPLAYING;
    hdr->dwFlags &= ~WHDR_PREPARED;
    return MMSYSERR_NOERROR;
}

static int caps(int id, WAVECAPS *caps, int size, const char *kind)
{
    WAVECAPS c = {0};
    if (id < -1 || id >= CABLES)
        return MMSYSERR_BADDEVICEID;
    if (id == -1)
        snprintf(c.szPname, sizeof c.szPname, "Wave Mapper (%s 0)", kind);
    else
        snprintf(c.szPname, sizeof c.szPname, "%s %d", kind, id);
    c.wChannels = 1;
    memcpy(caps, &c, (size_t)size < sizeof c ? (size_t)size : sizeof c);
    return MMSYSERR_NOERROR;
}

int waveOutOpen(Device **h, int id, WAVEFORMATEX *fmt, intptr_t cb, intptr_t inst, uint32_t flags) { return open_device(h, id, fmt, cb, 1); }
int waveOutClose(Device *h) { return close_device(h); }
int waveOutPrepareHeader(Device *h, WAVEHDR *hdr, uint32_t size) { return prepare(hdr); }
int waveOutUnprepareHeader(Device *h, WAVEHDR *hdr, uint32_t size) { return unprepare(hdr); }
int waveOutWrite(Device *h, WAVEHDR *hdr, uint32_t size) { return queue_buffer(h, hdr); }
int waveOutReset(Device *h) { return reset(h); }
int waveOutGetNumDevs(void) { return CABLES; }
int waveOutGetDevCaps(int id, WAVECAPS *c, int size) { return caps(id, c, size, "Cable Out"); }

int waveInOpen(Device **h, int id, WAVEFORMATEX *fmt, intptr_t cb, intptr_t inst, uint32_t flags) { return open_device(h, id, fmt, cb, 0); }
int waveInClose(Device *h) { return close_device(h); }
int waveInPrepareHeader(Device *h, WAVEHDR *hdr, uint32_t size) { return prepare(hdr); }
int waveInUnprepareHeader(Device *h, WAVEHDR *hdr, uint32_t size) { return unprepare(hdr); }
int waveInAddBuffer(Device *h, WAVEHDR *hdr, uint32_t size) { return queue_buffer(h, hdr); }
int waveInGetNumDevs(void) { return CABLES; }
int waveInGetDevCaps(int id, WAVECAPS *c, int size) { return caps(id, c, size, "Cable In"); }

int waveInStart(Device *h)
{
    pthread_mutex_lock(&h->lock);
    h->started = 1;
    pthread_cond_signal(&h->wake);
    pthread_mutex_unlock(&h->lock);
    return MMSYSERR_NOERROR;
}

int waveInStop(Device *h)
{
    pthread_mutex_lock(&h->lock);
    h->started = 0;
    pthread_mutex_unlock(&h->lock);
    return MMSYSERR_NOERROR;
}

int waveInReset(Device *h) { return reset(h); }
