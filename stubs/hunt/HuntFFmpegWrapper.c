/*
 * STAND-IN for HuntFFmpegWrapper.dll, the native media decoder of IxtaFen's maker, which cannot be had.
 * It exports only the functions that MediaEngine.vb declares and the program calls, with the declared
 * signatures (Cdecl). Decoding is handed to the ffmpeg and ffprobe programs through pipes; they must be
 * beside IxtaFen.exe or on PATH. Frames come as BGRA, 4 bytes per pixel. There is no audio device:
 * InitializePlayback, Play, Pause and SetVolume only record the handle's state.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <math.h>

#ifdef _WIN32
#include <windows.h>
#define EXPORT __declspec(dllexport)
#define WAVECALL __stdcall
#include "winpipe.h"
#else
#define EXPORT __attribute__((visibility("default")))
#define WAVECALL
#endif

#define MAXSLOT 16

typedef void (WAVECALL *WaveformProgressCallback)(int64_t current, int64_t total);

typedef struct {
    char *path;
    int w, h, slot, playing;
    double fps, volume;
    int64_t frames;
    int64_t last;  /* last frame delivered */
    int64_t end;   /* first frame found past the end of the stream */
    FILE *pipe;    /* running ffmpeg, its next frame is `next`, at size pw x ph */
    int64_t next;
    int pw, ph;
} Media;

/* Slots registered by SetGlobalVideoTargetPointer, and which handle's frame each holds. */
static struct { void *p; int w, h; Media *owner; int64_t frame; } slots[MAXSLOT];

/* Starts "<name> <args>" with a pipe to its standard output. On Windows the program beside
 * IxtaFen.exe comes first (CreateProcess searches that folder before PATH, see winpipe.h). */
static FILE *run(const char *name, const char *args)
{
    char cmd[8192];
    snprintf(cmd, sizeof cmd, "%s %s", name, args);
    return popen(cmd, "r");
}

/* ffprobe's "key=value" lines, with a newline in front so that every key follows one. */
static void probe(const char *args, char *out, size_t n)
{
    FILE *p = run("ffprobe", args);
    size_t k = 0;
    out[0] = '\n';
    if (p) { k = fread(out + 1, 1, n - 2, p); pclose(p); }
    out[k + 1] = 0;
}

/* A value from probe(); "30000/1001" is divided, "N/A" gives 0. */
static double val(const char *out, const char *key)
{
    char k[64];
    const char *p, *sl, *nl;
    double a, b;
    snprintf(k, sizeof k, "\n%s=", key);
    if (!(p = strstr(out, k))) return 0;
    p += strlen(k);
    a = atof(p);
    sl = strchr(p, '/');
    nl = strchr(p, '\n');
    if (sl && (!nl || sl < nl)) { b = atof(sl + 1); a = b != 0 ? a / b : 0; }
    return a;
}

static void stop(Media *m)
{
    if (m->pipe) { pclose(m->pipe); m->pipe = NULL; }
}

/* Decodes `frame` into out (tight w x h BGRA) or, with out NULL, into the handle's slot, scaled to
 * the slot's size. A running ffmpeg is read on when the frame lies at most `reach` frames ahead;
 * otherwise ffmpeg starts again at the frame's time.
 * 1 = new frame, 2 = past the end (keep the last one), -1 = error. */
static int deliver(Media *m, int64_t frame, void *out, int32_t size, double *sec, int64_t reach)
{
    char args[4096];
    void *dst = out;
    int w = m->w, h = m->h;
    size_t n;
    if (!out) {
        if (m->slot < 0 || m->slot >= MAXSLOT || !slots[m->slot].p) return -1;
        dst = slots[m->slot].p; w = slots[m->slot].w; h = slots[m->slot].h;
        if (slots[m->slot].owner == m && slots[m->slot].frame == frame) { m->last = frame; return 1; }
    } else if ((int64_t)size < (int64_t)w * h * 4) return -1;
    if (frame < 0) frame = 0;
    if (frame >= m->end) return 2;
    if (!m->pipe || m->pw != w || m->ph != h || frame < m->next || frame > m->next + reach) {
        stop(m);
        /* half a frame early, so that rounding cannot skip the asked frame; not turned, as the
         * probed width and height are the stored ones */
        snprintf(args, sizeof args, "-v quiet -nostdin -ss %.6f -noautorotate -i \"%s\" -map 0:v:0 -fps_mode passthrough -f rawvideo -pix_fmt bgra -vf scale=%d:%d -",
                 frame > 0 ? (frame - 0.5) / m->fps : 0.0, m->path, w, h);
        if (!(m->pipe = run("ffmpeg", args))) return -1;
        m->next = frame; m->pw = w; m->ph = h;
    }
    n = (size_t)w * h * 4;
    if (!out) slots[m->slot].owner = NULL;
    for (; m->next <= frame; m->next++) {
        if (fread(dst, 1, n, m->pipe) != n) {
            stop(m);
            if (frame == 0) return -1;
            m->end = frame;
            return 2;
        }
    }
    if (!out) { slots[m->slot].owner = m; slots[m->slot].frame = frame; }
    m->last = frame;
    if (sec) *sec = frame / m->fps;
    return 1;
}

EXPORT int32_t OpenMedia(const char *path, void **handle, int32_t bitDepth, int32_t scaleDen, int32_t slotIndex)
{
    char args[4096], out[4096];
    Media *m;
    (void)bitDepth; (void)scaleDen;
    *handle = NULL;
    snprintf(args, sizeof args, "-v error -select_streams v:0 -show_entries stream=width,height,avg_frame_rate,r_frame_rate,nb_frames:format=duration -of default=nw=1 \"%s\"", path);
    probe(args, out, sizeof out);
    if (val(out, "width") <= 0 || val(out, "height") <= 0) return -1;
    m = calloc(1, sizeof *m);
    m->path = malloc(strlen(path) + 1);
    strcpy(m->path, path);
    m->w = (int)val(out, "width");
    m->h = (int)val(out, "height");
    m->fps = val(out, "avg_frame_rate");
    if (m->fps <= 0) m->fps = val(out, "r_frame_rate");
    if (m->fps <= 0) m->fps = 30;
    m->frames = (int64_t)val(out, "nb_frames");
    if (m->frames <= 0) m->frames = llround(val(out, "duration") * m->fps);
    m->slot = slotIndex;
    m->volume = 1;
    m->last = -1;
    m->end = INT64_MAX;
    *handle = m;
    return 0;
}

EXPORT void CloseMedia(void *handle)
{
    Media *m = handle;
    int i;
    if (!m) return;
    stop(m);
    for (i = 0; i < MAXSLOT; i++) if (slots[i].owner == m) slots[i].owner = NULL;
    free(m->path);
    free(m);
}

EXPORT int32_t GetVideoInfo(void *handle, int32_t *w, int32_t *h, int32_t *bpp, double *fps, int64_t *totalFrames)
{
    Media *m = handle;
    if (!m) return -1;
    *w = m->w; *h = m->h; *bpp = 4; *fps = m->fps; *totalFrames = m->frames;
    return 0;
}

EXPORT int32_t GetFrameAtSamune(void *handle, int64_t frameNumber, void *outBuffer, int32_t bufferSize, double *outSec)
{
    if (!handle || !outBuffer) return -1;
    return deliver(handle, frameNumber, outBuffer, bufferSize, outSec, 0) == 1 ? 0 : -1;
}

/* Rows of bufferSize / height bytes (tight when bufferSize is w x h x 4); a row longer than that is
 * cut. 0 = done, -1 = error. */
EXPORT int32_t GetFrameAt(void *handle, int64_t frameNumber, void *outBuffer, int32_t bufferSize, double *outSec)
{
    Media *m = handle;
    uint8_t *tmp;
    int y, stride, row, r = -1;
    if (!m || !outBuffer) return -1;
    stride = bufferSize / m->h;
    row = stride < m->w * 4 ? stride : m->w * 4;
    tmp = malloc((size_t)m->w * m->h * 4);
    if (tmp && deliver(m, frameNumber, tmp, m->w * m->h * 4, outSec, 0) == 1) {
        for (y = 0; y < m->h; y++) memcpy((uint8_t *)outBuffer + (size_t)y * stride, tmp + (size_t)y * m->w * 4, row);
        r = 0;
    }
    free(tmp);
    return r;
}

EXPORT int32_t ExportSeek(void *handle, int64_t frameNumber, void *outBuffer, int32_t bufferSize, double *outSec)
{
    if (!handle) return -1;
    return deliver(handle, frameNumber, outBuffer, bufferSize, outSec, 0);
}

EXPORT int32_t GetNextFrameSequential(void *handle, void *outBuffer, int32_t bufferSize, double *outSec)
{
    Media *m = handle;
    if (!m) return -1;
    return deliver(m, m->last + 1, outBuffer, bufferSize, outSec, 0);
}

EXPORT int32_t GetFrameFastForward(void *handle, int64_t frameNumber, void *outBuffer, int32_t bufferSize, double *outSec)
{
    Media *m = handle;
    if (!m) return -1;
    /* up to two seconds ahead are decoded through rather than sought */
    return deliver(m, frameNumber, outBuffer, bufferSize, outSec, (int64_t)(2 * m->fps));
}

EXPORT void *SetGlobalVideoTargetPointer(int32_t slotIndex, void *targetPtr, int32_t width, int32_t height)
{
    if (slotIndex < 0 || slotIndex >= MAXSLOT) return NULL;
    slots[slotIndex].p = targetPtr;
    slots[slotIndex].w = width;
    slots[slotIndex].h = height;
    slots[slotIndex].owner = NULL;
    return targetPtr;
}

/* Raw little-endian Int16 peaks, one per 1/100 s, as MediaEngine.CreateWaveformCacheAsync computes
 * them for audio files: the largest absolute sample of all channels in each block of
 * sampleRate * channels / 100 interleaved floats, the blocks counted within reads of sampleRate
 * floats, times 32767 rounded half to even. Without an audio stream the file is left empty. */
EXPORT int32_t GenerateWaveformFile(const char *videoPath, const char *outputPath, WaveformProgressCallback progressCallback)
{
    char args[4096], info[4096];
    FILE *o, *p;
    float *buf;
    size_t n, i, j;
    int rate, ch, step, bad;
    int64_t total, cur = 0;
    snprintf(args, sizeof args, "-v error -select_streams a:0 -show_entries stream=sample_rate,channels:format=duration -of default=nw=1 \"%s\"", videoPath);
    probe(args, info, sizeof info);
    if (!strstr(info, "\nduration=")) return -1;  /* not a media file */
    rate = (int)val(info, "sample_rate");
    ch = (int)val(info, "channels");
    if (!(o = fopen(outputPath, "wb"))) return -1;
    if (rate <= 0 || ch <= 0) { fclose(o); return 0; }
    total = llround(val(info, "duration") * rate * ch);
    step = (int)lrint(rate * ch / 100.0);
    if (step < 1) step = 1;
    buf = malloc(sizeof(float) * rate);
    snprintf(args, sizeof args, "-v error -nostdin -i \"%s\" -map 0:a:0 -f f32le -acodec pcm_f32le -", videoPath);
    p = run("ffmpeg", args);
    while (p && (n = fread(buf, sizeof(float), rate, p)) > 0) {
        for (i = 0; i < n; i += step) {
            float mx = 0;
            long v;
            int16_t s;
            for (j = i; j < i + step && j < n; j++) if (fabsf(buf[j]) > mx) mx = fabsf(buf[j]);
            v = lrintf(mx * 32767.0f);
            s = (int16_t)(v > 32767 ? 32767 : v);
            fwrite(&s, sizeof s, 1, o);
        }
        cur += (int64_t)n;
        if (progressCallback) progressCallback(cur, total > cur ? total : cur);
    }
    bad = !p || pclose(p) != 0;
    free(buf);
    fclose(o);
    if (bad) { remove(outputPath); return -1; }
    return 0;
}

EXPORT int32_t InitializePlayback(void *handle)
{
    Media *m = handle;
    if (!m) return -1;
    m->playing = 0;
    return 0;
}

EXPORT int32_t Play(void *handle)
{
    Media *m = handle;
    if (!m) return -1;
    m->playing = 1;
    return 0;
}

EXPORT int32_t Pause(void *handle)
{
    Media *m = handle;
    if (!m) return -1;
    m->playing = 0;
    return 0;
}

EXPORT void SetVolume(void *handle, double volume)
{
    Media *m = handle;
    if (m) m->volume = volume;
}
