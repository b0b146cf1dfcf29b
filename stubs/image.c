/* Stand-in for the native engine that the library's DllImports name: it is not that engine.
 * This file holds what the plate and container parts share (the frame decoder, rotation,
 * tesseract reading) and the image utilities and licence query of ZallaTixApi.
 *
 * Numbers this stand-in chooses:
 *  - formats by integer: 0 GRAY8, 1 RGB (R, G, B bytes), 2 BMP24 and 3 JPEG (encoded, by their
 *    byte length), 4 UYVY (U Y0 V Y1), 5 YUY2 (Y0 U Y1 V), 6 NV12 (Y plane, then U V pairs),
 *    7 I420 (Y, U, V planes), 8 BAYER_RGGB (R G / G B cells; each pixel keeps its own sample
 *    and takes each other colour as the mean of that colour's samples among its 3x3 neighbours
 *    in the frame). Chroma covers 2x1 (packed) or 2x2 (planar) pixels, with (w + 1) / 2 and
 *    (h + 1) / 2 samples; YUV is full range (JFIF): R = Y + 1.402 (V - 128),
 *    G = Y - 0.344 (U - 128) - 0.714 (V - 128), B = Y + 1.772 (U - 128). Gray is
 *    (77 R + 150 G + 29 B) / 256.
 *  - rotation codes: 0 none, 1, 2, 3 = 90, 180, 270 degrees clockwise; others are refused.
 *  - colours are 0xRRGGBB; watermark text_position 0 is a band at the top of the output,
 *    1 at the bottom; the band is font_size pixels high, drawn after rotation, the text in
 *    DejaVu Sans Bold from 2 pixels in from the left. The blur is drawn before rotation, in
 *    the source's coordinates.
 *  - rectangles are x0, y0, x1, y1 with inclusive corners.
 *  - licence: two records, engine 1 (plates) and 2 (containers), each followed by 0, 0, 0:
 *    not licensed. The stand-in never grants a licence.
 *  - tesseract reads with page segmentation 11 (sparse text), upper-case letters and digits
 *    only. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <stb_image.h>
#include <stb_image_write.h>
#include <stb_truetype.h>
#include "engine.h"

static uint8_t clamp8(double v) { return v < 0 ? 0 : v > 255 ? 255 : (uint8_t)(v + 0.5); }

double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

int frame_raw_size(int fmt, int w, int h)
{
    int cw = (w + 1) / 2, ch = (h + 1) / 2;
    switch (fmt) {
    case FMT_GRAY8: case FMT_BAYER_RGGB: return w * h;
    case FMT_RGB: return 3 * w * h;
    case FMT_UYVY: case FMT_YUY2: return 4 * cw * h;
    case FMT_NV12: case FMT_I420: return w * h + 2 * cw * ch;
    default: return -1;
    }
}

static void put_yuv(uint8_t *p, int y, int u, int v)
{
    p[0] = clamp8(y + 1.402 * (v - 128));
    p[1] = clamp8(y - 0.344136 * (u - 128) - 0.714136 * (v - 128));
    p[2] = clamp8(y + 1.772 * (u - 128));
}

static void make_gray(frame_t *f)
{
    f->gray = malloc((size_t)f->w * f->h);
    for (int i = 0; i < f->w * f->h; i++) {
        const uint8_t *p = f->rgb + 3 * i;
        f->gray[i] = (uint8_t)((77 * p[0] + 150 * p[1] + 29 * p[2]) >> 8);
    }
}

/* len < 0: the caller gives no length for a raw frame (the find calls), so none is checked. */
int frame_decode(int fmt, const uint8_t *d, int len, int w, int h, frame_t *f)
{
    memset(f, 0, sizeof *f);
    if (!d) return -1;
    if (fmt == FMT_JPEG || fmt == FMT_BMP24) {
        int n;
        if (len <= 0 || !(f->rgb = stbi_load_from_memory(d, len, &f->w, &f->h, &n, 3))) return -1;
        make_gray(f);
        return 0;
    }
    int need = frame_raw_size(fmt, w, h);
    if (need < 0 || w <= 0 || h <= 0 || (len >= 0 && len < need)) return -1;
    f->w = w; f->h = h;
    f->rgb = malloc((size_t)3 * w * h);
    int cw = (w + 1) / 2, ch = (h + 1) / 2;
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            uint8_t *p = f->rgb + 3 * (y * w + x);
            const uint8_t *q;
            switch (fmt) {
            case FMT_GRAY8: p[0] = p[1] = p[2] = d[y * w + x]; break;
            case FMT_RGB: memcpy(p, d + 3 * (y * w + x), 3); break;
            case FMT_UYVY: q = d + 4 * (y * cw + x / 2); put_yuv(p, q[1 + 2 * (x & 1)], q[0], q[2]); break;
            case FMT_YUY2: q = d + 4 * (y * cw + x / 2); put_yuv(p, q[2 * (x & 1)], q[1], q[3]); break;
            case FMT_NV12: q = d + w * h + 2 * (y / 2 * cw + x / 2); put_yuv(p, d[y * w + x], q[0], q[1]); break;
            case FMT_I420: q = d + w * h + y / 2 * cw + x / 2; put_yuv(p, d[y * w + x], q[0], q[cw * ch]); break;
            case FMT_BAYER_RGGB: {   /* the colour of sample (u, v) is (u & 1) + (v & 1): 0 R, 1 G, 2 B */
                int sum[3] = { 0 }, cnt[3] = { 0 }, own = (x & 1) + (y & 1);
                for (int v = y - 1; v <= y + 1; v++)
                    for (int u = x - 1; u <= x + 1; u++)
                        if (u >= 0 && u < w && v >= 0 && v < h) {
                            sum[(u & 1) + (v & 1)] += d[v * w + u];
                            cnt[(u & 1) + (v & 1)]++;
                        }
                for (int c = 0; c < 3; c++) p[c] = c == own ? d[y * w + x] : cnt[c] ? (sum[c] + cnt[c] / 2) / cnt[c] : 0;
                break;
            }
            }
        }
    make_gray(f);
    return 0;
}

void frame_free(frame_t *f)
{
    free(f->rgb); free(f->gray);
    f->rgb = f->gray = NULL;
}

int frame_rotate(frame_t *f, int code)
{
    if (code < 0 || code > 3) return -1;
    if (code == 0) return 0;
    int w = f->w, h = f->h, nw = code == 2 ? w : h, nh = code == 2 ? h : w;
    uint8_t *rgb = malloc((size_t)3 * w * h);
    for (int y = 0; y < nh; y++)
        for (int x = 0; x < nw; x++) {
            int sx, sy;   /* the source pixel that lands on (x, y), turned clockwise */
            if (code == 1) { sx = y; sy = h - 1 - x; }
            else if (code == 2) { sx = w - 1 - x; sy = h - 1 - y; }
            else { sx = w - 1 - y; sy = x; }
            memcpy(rgb + 3 * (y * nw + x), f->rgb + 3 * (sy * w + sx), 3);
        }
    frame_free(f);
    f->rgb = rgb; f->w = nw; f->h = nh;
    make_gray(f);
    return 0;
}

/* Even-odd rule; xy holds n points as x, y pairs. */
int frame_inside(int x, int y, const int *xy, int n)
{
    int in = 0;
    for (int i = 0, j = n - 1; i < n; j = i++) {
        int xi = xy[2 * i], yi = xy[2 * i + 1], xj = xy[2 * j], yj = xy[2 * j + 1];
        if ((yi > y) != (yj > y) && x < (double)(xj - xi) * (y - yi) / (yj - yi) + xi) in = !in;
    }
    return in;
}

TessBaseAPI *ocr_open(void)
{
    TessBaseAPI *api = TessBaseAPICreate();
    TessBaseAPISetVariable(api, "debug_file", "/dev/null");
    if (TessBaseAPIInit3(api, NULL, "eng") != 0) { TessBaseAPIDelete(api); return NULL; }
    TessBaseAPISetVariable(api, "tessedit_char_whitelist", "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789");
    TessBaseAPISetPageSegMode(api, PSM_SPARSE_TEXT);
    return api;
}

/* A copy of the gray frame with all but the boxes of its bright regions (gray above the frame's
 * mean, 8 by 8 pixels or more, 4-connected) painted white: dark scenery around a plate would
 * otherwise be taken for a page of text. */
static uint8_t *bright_regions(const frame_t *f)
{
    int w = f->w, *stack = malloc(sizeof(int) * f->w * f->h);
    unsigned n = (unsigned)(f->w * f->h);
    uint8_t *seen = calloc(n, 1), *out = malloc(n);
    long sum = 0;
    for (unsigned i = 0; i < n; i++) sum += f->gray[i];
    int t = (int)(sum / n);
    memset(out, 255, n);
    for (int i = 0; i < (int)n; i++) {
        if (seen[i] || f->gray[i] <= t) continue;
        int top = 0, x0 = w, y0 = f->h, x1 = -1, y1 = -1;
        stack[top++] = i;
        seen[i] = 1;
        while (top) {
            int p = stack[--top], x = p % w, y = p / w;
            if (x < x0) x0 = x;
            if (x > x1) x1 = x;
            if (y < y0) y0 = y;
            if (y > y1) y1 = y;
            int next[4] = { x > 0 ? p - 1 : -1, x < w - 1 ? p + 1 : -1, p - w, p + w };
            for (int k = 0; k < 4; k++)
                if (next[k] >= 0 && next[k] < (int)n && !seen[next[k]] && f->gray[next[k]] > t) {
                    seen[next[k]] = 1;
                    stack[top++] = next[k];
                }
        }
        if (x1 - x0 >= 7 && y1 - y0 >= 7)
            for (int y = y0; y <= y1; y++) memcpy(out + y * w + x0, f->gray + y * w + x0, x1 - x0 + 1);
    }
    free(stack); free(seen);
    return out;
}

/* Reads the gray frame; returns the number of entries in *out (symbols and separators). */
int ocr_read(TessBaseAPI *api, const frame_t *f, sym_t **out)
{
    int n = 0, cap = 64;
    sym_t *s = malloc(cap * sizeof *s);
    uint8_t *page = bright_regions(f);
    TessBaseAPISetImage(api, page, f->w, f->h, 1, f->w);
    TessBaseAPISetSourceResolution(api, 70);
    if (TessBaseAPIRecognize(api, NULL) == 0) {
        TessResultIterator *it = TessBaseAPIGetIterator(api);
        if (it) do {
            const TessPageIterator *pit = TessResultIteratorGetPageIteratorConst(it);
            char *t = TessResultIteratorGetUTF8Text(it, RIL_SYMBOL);
            int x0, y0, x1, y1;
            if (t && t[0] && TessPageIteratorBoundingBox(pit, RIL_SYMBOL, &x0, &y0, &x1, &y1)) {
                if (n + 2 > cap) s = realloc(s, (cap *= 2) * sizeof *s);
                if (n && TessPageIteratorIsAtBeginningOf(pit, RIL_TEXTLINE)) s[n++] = (sym_t){ '\n' };
                else if (n && TessPageIteratorIsAtBeginningOf(pit, RIL_WORD)) s[n++] = (sym_t){ ' ' };
                s[n++] = (sym_t){ t[0], x0, y0, x1 - 1, y1 - 1, TessResultIteratorConfidence(it, RIL_SYMBOL),
                                  TessResultIteratorConfidence(it, RIL_WORD) };
            }
            TessDeleteText(t);
        } while (TessResultIteratorNext(it, RIL_SYMBOL));
        TessResultIteratorDelete(it);
    }
    free(page);
    *out = s;
    return n;
}

/* ---- image utilities ---- */

typedef struct { uint8_t *dst; int n; } sink_t;

static void sink_write(void *ctx, void *data, int size)
{
    sink_t *k = ctx;
    memcpy(k->dst + k->n, data, size);
    k->n += size;
}

static int finish(frame_t *f, int code_rotation, int quality, uint8_t *dest, int *dw, int *dh)
{
    sink_t k = { dest, 0 };
    if (frame_rotate(f, code_rotation) < 0 || !dest) { frame_free(f); return -1; }
    if (!stbi_write_jpg_to_func(sink_write, &k, f->w, f->h, 3, f->rgb, quality)) k.n = -1;
    *dw = f->w; *dh = f->h;
    frame_free(f);
    return k.n;
}

EXPORT int utilCompressImage(int src_format, const uint8_t *input_image, int image_size, int width, int height,
                             int code_rotation, int quality, uint8_t *dest_image, int *dest_width, int *dest_height)
{
    frame_t f;
    if (frame_decode(src_format, input_image, image_size, width, height, &f) < 0) return -1;
    return finish(&f, code_rotation, quality, dest_image, dest_width, dest_height);
}

EXPORT int utilBlurPlate(int src_format, const uint8_t *input_image, int image_size, int width, int height,
                         int code_rotation, int ouput_quality, const int *region_rect, int blur_level,
                         uint8_t *dest_image, int *dest_width, int *dest_height)
{
    frame_t f;
    if (frame_decode(src_format, input_image, image_size, width, height, &f) < 0) return -1;
    int x0 = region_rect[0] < 0 ? 0 : region_rect[0], y0 = region_rect[1] < 0 ? 0 : region_rect[1];
    int x1 = region_rect[2] >= f.w ? f.w - 1 : region_rect[2], y1 = region_rect[3] >= f.h ? f.h - 1 : region_rect[3];
    int r = blur_level, rw = x1 - x0 + 1;
    if (r > 0 && rw > 0 && y1 >= y0) {
        uint8_t *src = malloc((size_t)3 * f.w * f.h);
        memcpy(src, f.rgb, (size_t)3 * f.w * f.h);
        for (int y = y0; y <= y1; y++)
            for (int x = x0; x <= x1; x++) {
                int sum[3] = { 0 }, cnt = 0;   /* box of radius r, cut to the region */
                for (int v = y - r; v <= y + r; v++)
                    for (int u = x - r; u <= x + r; u++)
                        if (v >= y0 && v <= y1 && u >= x0 && u <= x1) {
                            for (int c = 0; c < 3; c++) sum[c] += src[3 * (v * f.w + u) + c];
                            cnt++;
                        }
                for (int c = 0; c < 3; c++) f.rgb[3 * (y * f.w + x) + c] = (uint8_t)(sum[c] / cnt);
            }
        free(src);
    }
    return finish(&f, code_rotation, ouput_quality, dest_image, dest_width, dest_height);
}

static unsigned char *font_data;

EXPORT int utilCompressImageWithWatermark(int src_format, const uint8_t *input_image, int image_size, int width,
                                          int height, int code_rotation, int quality, const char *str_text_overlay,
                                          int rgb_text_color, int rgb_background_color, int text_position,
                                          int font_size, uint8_t *dest_image, int *dest_width, int *dest_height)
{
    frame_t f;
    stbtt_fontinfo font;
    if (!font_data) {
        FILE *fp = fopen("/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf", "rb");
        if (!fp) return -1;
        fseek(fp, 0, SEEK_END);
        long n = ftell(fp);
        rewind(fp);
        font_data = malloc(n);
        if (fread(font_data, 1, n, fp) != (size_t)n) { free(font_data); font_data = NULL; }
        fclose(fp);
        if (!font_data) return -1;
    }
    if (text_position < 0 || text_position > 1 || font_size <= 0 || !stbtt_InitFont(&font, font_data, 0)) return -1;
    if (frame_decode(src_format, input_image, image_size, width, height, &f) < 0) return -1;
    if (frame_rotate(&f, code_rotation) < 0) { frame_free(&f); return -1; }
    int band = font_size < f.h ? font_size : f.h, top = text_position == 0 ? 0 : f.h - band;
    uint8_t bg[3] = { rgb_background_color >> 16, rgb_background_color >> 8, rgb_background_color };
    uint8_t fg[3] = { rgb_text_color >> 16, rgb_text_color >> 8, rgb_text_color };
    for (int y = top; y < top + band; y++)
        for (int x = 0; x < f.w; x++) memcpy(f.rgb + 3 * (y * f.w + x), bg, 3);
    float scale = stbtt_ScaleForPixelHeight(&font, (float)band);
    int ascent, pen = 2;
    stbtt_GetFontVMetrics(&font, &ascent, NULL, NULL);
    int base = top + (int)(ascent * scale);
    for (const char *c = str_text_overlay ? str_text_overlay : ""; *c; c++) {
        int adv, lsb, gw, gh, ox, oy;
        stbtt_GetCodepointHMetrics(&font, (unsigned char)*c, &adv, &lsb);
        unsigned char *g = stbtt_GetCodepointBitmap(&font, scale, scale, (unsigned char)*c, &gw, &gh, &ox, &oy);
        for (int v = 0; v < gh; v++)
            for (int u = 0; u < gw; u++) {
                int x = pen + ox + u, y = base + oy + v, a = g[v * gw + u];
                if (x < 0 || x >= f.w || y < top || y >= top + band) continue;
                uint8_t *p = f.rgb + 3 * (y * f.w + x);
                for (int k = 0; k < 3; k++) p[k] = (uint8_t)((fg[k] * a + p[k] * (255 - a)) / 255);
            }
        stbtt_FreeBitmap(g, NULL);
        pen += (int)(adv * scale);
    }
    return finish(&f, 0, quality, dest_image, dest_width, dest_height);
}

EXPORT int utilGetImageRegionRGB(const tImageDataRaw *src_image, const int *region_rect, tImageDataRaw *region_image)
{
    frame_t f;
    if (!src_image || !region_rect || !region_image) return -1;
    if (frame_decode(src_image->format, src_image->image, src_image->size, src_image->width, src_image->height, &f) < 0)
        return -1;
    int x0 = region_rect[0], y0 = region_rect[1], x1 = region_rect[2], y1 = region_rect[3];
    if (x0 < 0 || y0 < 0 || x1 < x0 || y1 < y0 || x1 >= f.w || y1 >= f.h) { frame_free(&f); return 0; }
    int w = x1 - x0 + 1, h = y1 - y0 + 1;
    for (int y = 0; y < h; y++) memcpy(region_image->image + 3 * y * w, f.rgb + 3 * ((y0 + y) * f.w + x0), 3 * w);
    region_image->width = w;
    region_image->height = h;
    region_image->size = 3 * w * h;
    region_image->format = FMT_RGB;
    frame_free(&f);
    return 1;
}

EXPORT int ocrGetLicenseStatus(int *arr_status)
{
    static const int records[8] = { 1, 0, 0, 0, 2, 0, 0, 0 };
    memcpy(arr_status, records, sizeof records);
    return 2;
}
