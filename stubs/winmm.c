/* Stand-in for the MIDI calls of Windows' winmm.dll, so that MIDI tester runs under Mono on
 * Linux (built as stubs/libwinmm.so, loaded for "winmm.dll" with LD_LIBRARY_PATH=stubs).
 * It is not a driver: it stands for one input and one output device wired as a loopback.
 * Every short message sent on the output, on a port, on a stream handle or played by a stream,
 * reaches the input when it is open and started. Only the calls that MIDIModule makes are here. */
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_ALLOCATED 4
#define MMSYSERR_INVALHANDLE 5
#define MIDIERR_UNPREPARED 64
#define CALLBACK_FUNCTION 0x30000
#define MIM_DATA 0x3C3
#define MOM_DONE 0x3C9
#define MHDR_DONE 1
#define MHDR_PREPARED 2
#define MHDR_INQUEUE 4
#define MHDR_ISSTRM 8
#define IN_HANDLE 1
#define OUT_HANDLE 2
#define STREAM_HANDLE 3

/* The layouts that Mono marshals MIDIModule's declarations to on 64-bit Linux. */
typedef struct { int16_t mid, pid; int32_t version; char label[32]; int32_t support; } inCaps;
typedef struct { int16_t mid, pid; int32_t version; char label[32];
                 int16_t technology, voices, notes, channelMask; int32_t support; } outCaps;
typedef struct { char *data; int32_t length, recorded, user, flags, next, reserved, offset, r[4]; } midiHdr;
typedef void (*inCallback)(int handle, int msg, int instance, int param1, int param2);
typedef void (*outCallback)(int handle, int msg, int instance, midiHdr *hdr, int param2);

/* A queued buffer: the stream's own copy of the caller's header and events. */
typedef struct buffer { midiHdr hdr; struct buffer *next; int pos; char events[]; } buffer;

static pthread_mutex_t inLock = PTHREAD_MUTEX_INITIALIZER;
static inCallback inCb;
static int inInstance, inOpen, inStarted, outOpen;
static struct timespec inStart;

static struct {
    pthread_mutex_t lock;
    pthread_cond_t wake;
    pthread_t thread;
    outCallback cb;
    int instance, open, playing, tempo;
    buffer *queue;
} stream = { PTHREAD_MUTEX_INITIALIZER };

static long long microseconds(struct timespec t) { return t.tv_sec * 1000000LL + t.tv_nsec / 1000; }

static void deliver(int msg)
{
    pthread_mutex_lock(&inLock);
    if (inOpen && inStarted && inCb) {
        struct timespec now;
        clock_gettime(CLOCK_MONOTONIC, &now);
        inCb(IN_HANDLE, MIM_DATA, inInstance, msg, (int)((microseconds(now) - microseconds(inStart)) / 1000));
    }
    pthread_mutex_unlock(&inLock);
}

static int fillCaps(unsigned id, void *caps, unsigned size, unsigned capsSize, const char *label)
{
    if (id >= 1) return MMSYSERR_BADDEVICEID;
    char full[sizeof(outCaps)] = { 0 };
    snprintf(((inCaps *)full)->label, 32, "%s", label);
    memcpy(caps, full, size < capsSize ? size : capsSize);
    return 0;
}

static int errorText(int code, char *text, unsigned length)
{
    const char *s = code == 0 ? "No error (stand-in)"
        : code == MMSYSERR_BADDEVICEID ? "Stand-in: no MIDI device has this ID"
        : code == MMSYSERR_ALLOCATED ? "Stand-in: the device is already open"
        : code == MMSYSERR_INVALHANDLE ? "Stand-in: the handle is not open"
        : code == MIDIERR_UNPREPARED ? "Stand-in: the header is not prepared"
        : "Stand-in: unknown error";
    if (length) snprintf(text, length, "%s", s);
    return 0;
}

int midiInGetNumDevs(void) { return 1; }
int midiOutGetNumDevs(void) { return 1; }

int midiInGetDevCaps(unsigned id, inCaps *caps, unsigned size)
{ return fillCaps(id, caps, size, sizeof(inCaps), "Loopback in (winmm stand-in)"); }

int midiOutGetDevCaps(unsigned id, outCaps *caps, unsigned size)
{ return fillCaps(id, caps, size, sizeof(outCaps), "Loopback out (winmm stand-in)"); }

int midiInGetErrorText(int code, char *text, unsigned length) { return errorText(code, text, length); }
int midiOutGetErrorText(int code, char *text, unsigned length) { return errorText(code, text, length); }

int midiInOpen(int *handle, unsigned id, inCallback cb, int instance, int flags)
{
    int result = 0;
    pthread_mutex_lock(&inLock);
    if (id >= 1) result = MMSYSERR_BADDEVICEID;
    else if (inOpen) result = MMSYSERR_ALLOCATED;
    else {
        inOpen = 1;
        inStarted = 0;
        inCb = (flags & 0x70000) == CALLBACK_FUNCTION ? cb : NULL;
        inInstance = instance;
        *handle = IN_HANDLE;
    }
    pthread_mutex_unlock(&inLock);
    return result;
}

static int inCall(int handle, int open, int started)
{
    if (handle != IN_HANDLE || !inOpen) return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&inLock);
    if (started && !inStarted) clock_gettime(CLOCK_MONOTONIC, &inStart);
    inOpen = open;
    inStarted = started;
    pthread_mutex_unlock(&inLock);
    return 0;
}

int midiInClose(int handle) { return inCall(handle, 0, 0); }
int midiInStart(int handle) { return inCall(handle, 1, 1); }
int midiInStop(int handle) { return inCall(handle, 1, 0); }

int midiOutOpen(int *handle, unsigned id, int cb, int instance, int flags)
{
    if (id >= 1) return MMSYSERR_BADDEVICEID;
    if (outOpen) return MMSYSERR_ALLOCATED;
    outOpen = 1;
    *handle = OUT_HANDLE;
    return 0;
}

int midiOutClose(int handle)
{
    if (handle != OUT_HANDLE || !outOpen) return MMSYSERR_INVALHANDLE;
    outOpen = 0;
    return 0;
}

int midiOutShortMsg(int handle, int msg)
{
    if (!(handle == OUT_HANDLE && outOpen) && !(handle == STREAM_HANDLE && stream.open))
        return MMSYSERR_INVALHANDLE;
    deliver(msg);
    return 0;
}

int midiOutPrepareHeader(int handle, midiHdr *hdr, unsigned size)
{
    hdr->flags |= MHDR_PREPARED;
    return 0;
}

int midiOutUnprepareHeader(int handle, midiHdr *hdr, unsigned size)
{
    hdr->flags &= ~MHDR_PREPARED;
    return 0;
}

int midiStreamOpen(int *handle, unsigned *id, unsigned count, outCallback cb, int instance, int flags)
{
    if (count != 1 || *id >= 1) return MMSYSERR_BADDEVICEID;
    pthread_mutex_lock(&stream.lock);
    int result = stream.open ? MMSYSERR_ALLOCATED : 0;
    if (!result) {
        pthread_condattr_t attr;
        pthread_condattr_init(&attr);
        pthread_condattr_setclock(&attr, CLOCK_MONOTONIC);
        pthread_cond_init(&stream.wake, &attr);
        stream.open = 1;
        stream.playing = 0;
        stream.tempo = 500000;
        stream.cb = (flags & 0x70000) == CALLBACK_FUNCTION ? cb : NULL;
        stream.instance = instance;
        *handle = STREAM_HANDLE;
    }
    pthread_mutex_unlock(&stream.lock);
    return result;
}

/* Called with the stream locked: marks the copy done, reports it, then frees it. */
static void finish(buffer *b, int report)
{
    b->hdr.flags = (b->hdr.flags & ~MHDR_INQUEUE) | MHDR_DONE;
    pthread_mutex_unlock(&stream.lock);
    if (report && stream.cb) stream.cb(STREAM_HANDLE, MOM_DONE, stream.instance, &b->hdr, 0);
    free(b);
    pthread_mutex_lock(&stream.lock);
}

int midiStreamOut(int handle, midiHdr *hdr, unsigned size)
{
    if (handle != STREAM_HANDLE || !stream.open) return MMSYSERR_INVALHANDLE;
    if (!(hdr->flags & MHDR_PREPARED)) return MIDIERR_UNPREPARED;
    buffer *b = calloc(1, sizeof(buffer) + hdr->recorded);
    b->hdr = *hdr;
    b->hdr.data = b->events;
    b->hdr.flags = (hdr->flags & ~MHDR_DONE) | MHDR_INQUEUE | MHDR_ISSTRM;
    memcpy(b->events, hdr->data, hdr->recorded);
    pthread_mutex_lock(&stream.lock);
    buffer **last = &stream.queue;
    while (*last) last = &(*last)->next;
    *last = b;
    pthread_cond_broadcast(&stream.wake);
    pthread_mutex_unlock(&stream.lock);
    return 0;
}

/* Plays the queue: each event waits its DeltaTime in ticks, 96 ticks to a quarter note. */
static void *play(void *unused)
{
    struct timespec due;
    clock_gettime(CLOCK_MONOTONIC, &due);
    pthread_mutex_lock(&stream.lock);
    while (stream.playing) {
        buffer *b = stream.queue;
        if (!b) {
            pthread_cond_wait(&stream.wake, &stream.lock);
            clock_gettime(CLOCK_MONOTONIC, &due);
            continue;
        }
        if (b->pos + 12 > b->hdr.recorded) {
            stream.queue = b->next;
            finish(b, 1);
            continue;
        }
        int32_t *event = (int32_t *)(b->events + b->pos);
        long long at = microseconds(due) + (long long)event[0] * stream.tempo / 96;
        due.tv_sec = at / 1000000;
        due.tv_nsec = at % 1000000 * 1000;
        while (stream.playing && pthread_cond_timedwait(&stream.wake, &stream.lock, &due) != ETIMEDOUT)
            ;
        if (!stream.playing) break;
        b->pos += 12;
        int type = (event[2] >> 24) & 0x3F, data = event[2] & 0xFFFFFF;
        if (type == 1) stream.tempo = data;
        if (type == 0) {
            pthread_mutex_unlock(&stream.lock);
            deliver(data);
            pthread_mutex_lock(&stream.lock);
        }
    }
    pthread_mutex_unlock(&stream.lock);
    return NULL;
}

int midiStreamRestart(int handle)
{
    if (handle != STREAM_HANDLE || !stream.open) return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&stream.lock);
    if (!stream.playing) {
        stream.playing = 1;
        pthread_create(&stream.thread, NULL, play, NULL);
    }
    pthread_mutex_unlock(&stream.lock);
    return 0;
}

static int stop(int handle, int report)
{
    if (handle != STREAM_HANDLE || !stream.open) return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&stream.lock);
    int wasPlaying = stream.playing;
    stream.playing = 0;
    if (wasPlaying) pthread_cond_broadcast(&stream.wake);
    pthread_mutex_unlock(&stream.lock);
    if (wasPlaying) pthread_join(stream.thread, NULL);
    pthread_mutex_lock(&stream.lock);
    while (stream.queue) {
        buffer *b = stream.queue;
        stream.queue = b->next;
        finish(b, report);
    }
    pthread_mutex_unlock(&stream.lock);
    return 0;
}

/* Stop hands the queued buffers back done; Close drops them without a callback. */
int midiStreamStop(int handle) { return stop(handle, 1); }

int midiStreamClose(int handle)
{
    int result = stop(handle, 0);
    if (!result) stream.open = 0;
    return result;
}
