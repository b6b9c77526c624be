/*
 * STAND-IN for HuntRenderEngine.dll, the native frame compositor and export encoder pipe of IxtaFen's
 * maker, which cannot be had. It exports only the functions that MediaEngine.vb declares and the
 * program calls, with the declared signatures (Cdecl), and GetFramePixels for the screenshot.
 * It keeps a BGRA canvas in memory. There is no Direct3D: GetInteropSurface returns 0, so the editor's
 * preview image stays blank. Pictures (3 or 4 bytes per pixel) and rectangle shapes are drawn
 * nearest-neighbour with position (the centre), scale, rotation, crop and opacity; other shape types,
 * shape borders, text and tables are accepted and not drawn (no font rasteriser). StartEncoder's mode
 * is not used: the canvas already has the output size.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <math.h>

#ifdef _WIN32
#include <windows.h>
#define EXPORT __declspec(dllexport)
#include "winpipe.h"
#else
#define EXPORT __attribute__((visibility("default")))
#endif

#define MAXSLOT 16

static uint8_t *canvas;
static int cw, ch;
static uint8_t *slots[MAXSLOT];
static int sw, sh, nslots;
static FILE *encoder;
static char logPath[1024];

typedef struct {
    const uint8_t *p;  /* NULL = the colour c */
    int w, h, bpp;
    double x0, y0, kx, ky;  /* source pixel = (x0 + kx * x, y0 + ky * y) for x, y inside the rectangle */
    uint8_t c[4];      /* BGRA */
} Source;

/* Fills the rectangle dw x dh centred on (cx, cy), turned by rot degrees (clockwise, y down). */
static void draw(double cx, double cy, double dw, double dh, double rot, double opacity, const Source *s)
{
    double a = rot * 3.14159265358979 / 180, co = cos(a), si = sin(a), r = 0.5 * sqrt(dw * dw + dh * dh);
    int x, y, k, x0, x1, y0, y1;
    if (!canvas || dw <= 0 || dh <= 0 || opacity <= 0) return;
    x0 = cx - r < 0 ? 0 : (int)(cx - r);
    y0 = cy - r < 0 ? 0 : (int)(cy - r);
    x1 = cx + r + 1 > cw ? cw : (int)(cx + r + 1);
    y1 = cy + r + 1 > ch ? ch : (int)(cy + r + 1);
    for (y = y0; y < y1; y++) {
        for (x = x0; x < x1; x++) {
            double px = x + 0.5 - cx, py = y + 0.5 - cy;
            double lx = px * co + py * si + dw / 2, ly = -px * si + py * co + dh / 2;
            const uint8_t *q = s->c;
            uint8_t *d = canvas + ((size_t)y * cw + x) * 4;
            double f;
            if (lx < 0 || ly < 0 || lx >= dw || ly >= dh) continue;
            if (s->p) {
                int u = (int)(s->x0 + s->kx * lx), v = (int)(s->y0 + s->ky * ly);
                u = u < 0 ? 0 : u >= s->w ? s->w - 1 : u;
                v = v < 0 ? 0 : v >= s->h ? s->h - 1 : v;
                q = s->p + ((size_t)v * s->w + u) * s->bpp;
            }
            f = (s->p && s->bpp == 3 ? 1.0 : q[3] / 255.0) * opacity;
            if (f > 1) f = 1;
            for (k = 0; k < 3; k++) d[k] = (uint8_t)(q[k] * f + d[k] * (1 - f) + 0.5);
            d[3] = (uint8_t)(255 * f + d[3] * (1 - f) + 0.5);
        }
    }
}

static void freeSlots(void)
{
    int i;
    for (i = 0; i < nslots; i++) { free(slots[i]); slots[i] = NULL; }
    nslots = 0;
}

EXPORT int32_t InitRenderEngine(void)
{
    return 0;
}

EXPORT void ReleaseRenderEngine(void)
{
    free(canvas);
    canvas = NULL;
    cw = ch = 0;
    freeSlots();
}

EXPORT int32_t InitMainBuf(int32_t width, int32_t height)
{
    free(canvas);
    canvas = calloc((size_t)width * height, 4);
    cw = canvas ? width : 0;
    ch = canvas ? height : 0;
    return canvas ? 0 : -1;
}

/* Returns the number of slots allocated. */
EXPORT int32_t InitBuf(int32_t width, int32_t height, int32_t slotCount)
{
    freeSlots();
    sw = width;
    sh = height;
    while (nslots < slotCount && nslots < MAXSLOT && (slots[nslots] = calloc((size_t)width * height, 4)))
        nslots++;
    return nslots;
}

EXPORT void *GetVramPtr(int32_t slotIndex)
{
    return slotIndex >= 0 && slotIndex < nslots ? slots[slotIndex] : NULL;
}

EXPORT void *PrepareSlot(int32_t slotIndex)
{
    return GetVramPtr(slotIndex);
}

EXPORT void BeginFrame(float r, float g, float b, float a, int32_t frameIdx, int32_t target)
{
    uint8_t c[4];
    size_t i;
    (void)frameIdx; (void)target;
    c[0] = (uint8_t)(b * 255 + 0.5f); c[1] = (uint8_t)(g * 255 + 0.5f);
    c[2] = (uint8_t)(r * 255 + 0.5f); c[3] = (uint8_t)(a * 255 + 0.5f);
    for (i = 0; canvas && i < (size_t)cw * ch; i++) memcpy(canvas + i * 4, c, 4);
}

/* buf NULL = the slot trackIdx, which holds the bufW x bufH picture stretched to the slot's size.
 * The picture covers origW x origH times scale centred on (posX, posY); the crop rectangle
 * srcX, srcY, srcW, srcH (in bufW x bufH pixels) keeps its place within it. */
EXPORT void DrawImageFrame(int32_t trackIdx, const void *pBuffer, int32_t clipID, int32_t isVideo,
                           int32_t bufW, int32_t bufH, float origW, float origH,
                           float posX, float posY, float rotate, float scale,
                           float opacity, int32_t bpp,
                           float srcX, float srcY, float srcW, float srcH)
{
    Source s;
    double fw = (double)origW * scale, fh = (double)origH * scale, dw, dh, sx = 1, sy = 1;
    (void)clipID; (void)isVideo;
    if (bufW <= 0 || bufH <= 0) return;
    memset(&s, 0, sizeof s);
    if (pBuffer) {
        s.p = pBuffer; s.w = bufW; s.h = bufH; s.bpp = bpp;
    } else {
        if (trackIdx < 0 || trackIdx >= nslots) return;
        s.p = slots[trackIdx]; s.w = sw; s.h = sh; s.bpp = 4;
        sx = (double)sw / bufW; sy = (double)sh / bufH;
    }
    if (s.bpp != 3 && s.bpp != 4) return;
    dw = srcW / bufW * fw;
    dh = srcH / bufH * fh;
    s.x0 = srcX * sx; s.y0 = srcY * sy;
    s.kx = srcW / dw * sx; s.ky = srcH / dh * sy;
    draw(posX + (srcX + srcW / 2 - bufW / 2.0) / bufW * fw, posY + (srcY + srcH / 2 - bufH / 2.0) / bufH * fh,
         dw, dh, rotate, opacity, &s);
}

/* Only shapeType 1 (Rectangle) is filled. */
EXPORT void DrawShapeFrame(int32_t trackIdx, int32_t shapeType,
                           float fillR, float fillG, float fillB, float fillA,
                           float borderR, float borderG, float borderB, float borderThickness,
                           int32_t lineJoin, float posX, float posY, float width, float height,
                           float rotate, float scale, float globalOpacity,
                           float opt1, float opt2, float opt3, int32_t clipID)
{
    Source s;
    (void)trackIdx; (void)borderR; (void)borderG; (void)borderB; (void)borderThickness;
    (void)lineJoin; (void)opt1; (void)opt2; (void)opt3; (void)clipID;
    if (shapeType != 1) return;
    memset(&s, 0, sizeof s);
    s.c[0] = (uint8_t)(fillB * 255 + 0.5f); s.c[1] = (uint8_t)(fillG * 255 + 0.5f);
    s.c[2] = (uint8_t)(fillR * 255 + 0.5f); s.c[3] = (uint8_t)(fillA * 255 + 0.5f);
    draw(posX, posY, (double)width * scale, (double)height * scale, rotate, globalOpacity, &s);
}

/* D2D_TextHeader and the D2D_CharData array: accepted, not drawn. */
EXPORT void DrawTextLayer(const void *header, const void *pCharDataArray)
{
    (void)header; (void)pCharDataArray;
}

/* The D2D_TableHeader payload: accepted, not drawn. */
EXPORT void DrawTableLayer(const void *pData)
{
    (void)pData;
}

EXPORT void ClearCache(void)
{
}

EXPORT int32_t EndFrame(void)
{
    return 0;
}

EXPORT void *GetInteropSurface(void)
{
    return NULL;
}

/* Copies the canvas (tight BGRA) into the buffer: 0 = done, -1 = no canvas or too small a buffer. */
EXPORT int32_t GetFramePixels(void *pDestBuffer, int32_t bufferSize)
{
    if (!canvas || !pDestBuffer || (int64_t)bufferSize < (int64_t)cw * ch * 4) return -1;
    memcpy(pDestBuffer, canvas, (size_t)cw * ch * 4);
    return 0;
}

/* Starts the command line with a pipe to its standard input (raw BGRA frames of the canvas).
 * On Windows an ffmpeg.exe in IxtaFen.exe's folder comes before PATH (see winpipe.h). */
EXPORT int32_t StartEncoder(const char *command, int32_t w, int32_t h, int32_t mode)
{
    (void)w; (void)h; (void)mode;
    if (encoder) { pclose(encoder); encoder = NULL; }
    encoder = popen(command, "w");
    return encoder ? 0 : -1;
}

EXPORT int32_t SubmitFrame(void)
{
    size_t n = (size_t)cw * ch * 4;
    if (!encoder || !canvas) return -1;
    return fwrite(canvas, 1, n, encoder) == n ? 0 : -1;
}

/* Closes the pipe and waits for the encoder to finish. */
EXPORT void StopEncoder(void)
{
    if (encoder) { pclose(encoder); encoder = NULL; }
}

/* Recorded only. */
EXPORT void SetLogPath(const char *path)
{
    snprintf(logPath, sizeof logPath, "%s", path ? path : "");
}
