/* Stand-in for the sound device's native library fmodce.dll, which can't be had here.
   It plays nothing: it opens PCM WAV files and keeps each stream's length and a play clock,
   for the ten functions that src/FMOD.vb imports. Built by stubs/fmodce.targets. */
#include <stdio.h>
#include <string.h>
#include <time.h>

#define MAX_STREAMS 16
#define LOOP_BIT 2

typedef struct {
    int open, mode, playing;
    unsigned int length, byteRate, position;
    long long startMs;
} Stream;

static Stream streams[MAX_STREAMS];
static int initialised;

static long long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000LL + ts.tv_nsec / 1000000;
}

static Stream *find(void *handle)
{
    size_t i = (size_t)handle;
    return i >= 1 && i <= MAX_STREAMS && streams[i - 1].open ? &streams[i - 1] : NULL;
}

static unsigned int le32(const unsigned char *b)
{
    return b[0] | b[1] << 8 | b[2] << 16 | (unsigned int)b[3] << 24;
}

int FSOUND_Init(int mixrate, int maxsoftwarechannels, int flags)
{
    initialised = 1;
    return 1;
}

void FSOUND_Close(void)
{
    memset(streams, 0, sizeof streams);
    initialised = 0;
}

void *FSOUND_Stream_Open(const char *name, int mode, int offset, int length)
{
    unsigned char head[12], fmt[16];
    unsigned int size, byteRate = 0, dataSize = 0;
    int i, pcm = 0, hasData = 0;
    FILE *f;
    if (!initialised || !name || !(f = fopen(name, "rb")))
        return NULL;
    if (fread(head, 1, 12, f) == 12 && !memcmp(head, "RIFF", 4) && !memcmp(head + 8, "WAVE", 4)) {
        while (!hasData && fread(head, 1, 8, f) == 8) {
            size = le32(head + 4);
            if (!memcmp(head, "fmt ", 4) && size >= 16 && fread(fmt, 1, 16, f) == 16) {
                pcm = fmt[0] == 1 && fmt[1] == 0;
                byteRate = le32(fmt + 8);
                size -= 16;
            } else if (!memcmp(head, "data", 4)) {
                dataSize = size;
                hasData = 1;
            }
            if (fseek(f, size + (size & 1), SEEK_CUR))
                break;
        }
    }
    fclose(f);
    if (!pcm || !hasData || !byteRate)
        return NULL;
    for (i = 0; i < MAX_STREAMS; i++)
        if (!streams[i].open) {
            memset(&streams[i], 0, sizeof streams[i]);
            streams[i].open = 1;
            streams[i].mode = mode;
            streams[i].length = dataSize;
            streams[i].byteRate = byteRate;
            return (void *)(size_t)(i + 1);
        }
    return NULL;
}

unsigned int FSOUND_Stream_GetPosition(void *handle)
{
    Stream *s = find(handle);
    unsigned long long p;
    if (!s)
        return 0;
    if (!s->playing)
        return s->position;
    p = s->position + (unsigned long long)(now_ms() - s->startMs) * s->byteRate / 1000;
    if (p < s->length)
        return (unsigned int)p;
    return s->mode & LOOP_BIT && s->length ? (unsigned int)(p % s->length) : s->length;
}

int FSOUND_Stream_GetLength(void *handle)
{
    Stream *s = find(handle);
    return s ? (int)s->length : 0;
}

int FSOUND_Stream_GetLengthMs(void *handle)
{
    Stream *s = find(handle);
    return s ? (int)(s->length * 1000ULL / s->byteRate) : 0;
}

int FSOUND_Stream_Play(int channel, void *handle)
{
    Stream *s = find(handle);
    if (!s)
        return -1;
    s->startMs = now_ms();
    s->playing = 1;
    return channel;
}

int FSOUND_Stream_SetPosition(void *handle, unsigned int position)
{
    Stream *s = find(handle);
    if (!s || position > s->length)
        return 0;
    s->position = position;
    s->startMs = now_ms();
    return 1;
}

int FSOUND_Stream_Stop(void *handle)
{
    Stream *s = find(handle);
    if (!s)
        return 0;
    s->position = FSOUND_Stream_GetPosition(handle);
    s->playing = 0;
    return 1;
}

int FSOUND_Stream_Close(void *handle)
{
    Stream *s = find(handle);
    if (!s)
        return 0;
    s->open = 0;
    return 1;
}
