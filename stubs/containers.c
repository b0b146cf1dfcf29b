/* Stand-in for the native engine that the library's DllImports name: its container-code reader,
 * the calls of ZalvinorContainerApi. It is not that engine; tesseract reads the text (see
 * image.c).
 *
 * Numbers this stand-in chooses:
 *  - statuses: -1 the engine isn't running or an argument is refused, -2 a frame that can't be
 *    decoded, -3 tesseract failed to start.
 *  - a code is three owner letters, the category letter U, J or Z, six serial digits and the
 *    check digit, each group standing alone or with one space before the serial and the check
 *    digit, as a whole word or words; its average character height must lie between
 *    min_digits_height and max_digits_height pixels. The size and type code is the next four
 *    letters and digits after it, on the same line or the next.
 *  - ISO 6346 check digit: letters count A = 10, B = 12, ... Z = 38 (skipping 11, 22 and 33),
 *    digits their value; each of the first ten is weighted 2^position, and the sum mod 11
 *    mod 10 is the digit.
 *  - at most 8 codes a frame; the polygon region holds up to 64 points. */
#include <ctype.h>
#include <stdlib.h>
#include <string.h>
#include "engine.h"

#define MAX_CODES 8

static struct {
    int running, min_h, max_h, read_size_type, rotation, slant, roi_n, roi_type;
    int roi[2 * 64];
    TessBaseAPI *api;
    tContainer6346DataRaw codes[MAX_CODES];
    int ncodes;
    double read_ms;
} eng;

static int is_gap(const sym_t *s, int n, int i) { return i < 0 || i >= n || s[i].ch == ' ' || s[i].ch == '\n'; }

static int check_digit(const char *code)
{
    int sum = 0;
    for (int i = 0; i < 10; i++) {
        int v = code[i] - '0';
        if (isupper((unsigned char)code[i])) {
            v = 10;
            for (char l = 'A'; l < code[i]; l++)
                if (++v % 11 == 0) v++;
        }
        sum += v << i;
    }
    return sum % 11 % 10;
}

/* Matches a code starting at symbol i; fills idx with its 11 symbols and returns the index after it. */
static int match_code(const sym_t *s, int n, int i, int *idx)
{
    if (!is_gap(s, n, i - 1)) return 0;
    for (int k = 0, j = i; k < 11; k++) {
        if ((k == 4 || k == 10) && j < n && s[j].ch == ' ') j++;
        if (j >= n) return 0;
        char c = s[j].ch;
        if (k < 3 ? !isupper((unsigned char)c) : k == 3 ? !strchr("UJZ", c) || !c : !isdigit((unsigned char)c)) return 0;
        idx[k] = j++;
        if (k == 10) return is_gap(s, n, j) ? j : 0;
    }
    return 0;
}

EXPORT int ocrContainerInitialize(int containers_code, int same_code_delay, int min_digits_height, int max_digits_height,
                                  int ocr_complexity, int read_size_type_code, int read_code_layout, int reserved)
{
    if (!eng.api && !(eng.api = ocr_open())) return -3;
    eng.running = 1;
    eng.min_h = min_digits_height; eng.max_h = max_digits_height;
    eng.read_size_type = read_size_type_code != 0;
    eng.rotation = eng.slant = eng.roi_n = eng.ncodes = 0;
    return 1;
}

EXPORT int ocrContainerInitialized(void) { return eng.running ? 1 : 0; }

EXPORT int ocrContainerShutdown(void)
{
    if (!eng.running) return -1;
    TessBaseAPIEnd(eng.api);
    TessBaseAPIDelete(eng.api);
    memset(&eng, 0, sizeof eng);
    return 1;
}

/* Adds the codes among the n symbols that tesseract read to eng.codes. */
static void collect_codes(const sym_t *s, int n)
{
    for (int i = 0; i < n && eng.ncodes < MAX_CODES; i++) {
        int idx[11], end = match_code(s, n, i, idx);
        if (!end) continue;
        tContainer6346DataRaw c = { 0 };
        int box[4] = { 1 << 30, 1 << 30, -1, -1 };
        double heights = 0, conf = 0;
        for (int k = 0; k < 11; k++) {
            const sym_t *q = &s[idx[k]];
            c.container_code[k] = q->ch;
            heights += q->y1 - q->y0 + 1;
            conf += q->conf;
            box_add(box, q);
        }
        if (heights / 11 < eng.min_h || heights / 11 > eng.max_h) continue;
        if (eng.roi_n && !frame_inside((box[0] + box[2]) / 2, (box[1] + box[3]) / 2, eng.roi, eng.roi_n)) continue;
        memcpy(c.owner_code, c.container_code, 4);
        memcpy(c.serial_code, c.container_code + 4, 6);
        int j = end;
        while (j < n && is_gap(s, n, j)) j++;
        if (eng.read_size_type && j + 4 <= n && is_gap(s, n, j + 4)) {
            int k = 0;
            while (k < 4 && isalnum((unsigned char)s[j + k].ch)) k++;
            for (int m = 0; k == 4 && m < 4; m++) c.size_type_code[m] = s[j + m].ch;
        }
        c.read_confidence = conf / 11;
        c.average_digits_height = heights / 11;
        c.control_digit = c.container_code[10] - '0';
        c.confidence_correct_code = check_digit(c.container_code) == c.control_digit;
        c.num_digits = 11;
        memcpy(c.codes_bounding_box, box, sizeof box);
        eng.codes[eng.ncodes++] = c;
        i = end;
    }
}

static int find_codes(int fmt, const uint8_t *src, int len, int w, int h)
{
    frame_t f;
    sym_t *s;
    double start = now_ms();
    if (!eng.running) return -1;
    if (frame_decode(fmt, src, len, w, h, &f) < 0) return -2;
    frame_rotate(&f, eng.rotation);
    eng.ncodes = 0;
    /* A frame that gives no code is read once more as its negative, for a light code on a dark container. */
    for (int pass = 0; pass < 2 && !eng.ncodes; pass++) {
        if (pass)
            for (int i = 0; i < f.w * f.h; i++) f.gray[i] = 255 - f.gray[i];
        int n = ocr_read(eng.api, &f, &s);
        collect_codes(s, n);
        free(s);
    }
    frame_free(&f);
    eng.read_ms = now_ms() - start;
    return eng.ncodes;
}

EXPORT int ocrContainerFindCodeGray8(const uint8_t *src_image, int image_width, int image_height)
{ return find_codes(FMT_GRAY8, src_image, -1, image_width, image_height); }
EXPORT int ocrContainerFindCodeRGB(const uint8_t *src_image, int image_width, int image_height)
{ return find_codes(FMT_RGB, src_image, -1, image_width, image_height); }
EXPORT int ocrContainerFindCodeYUY2(const uint8_t *src_image, int image_width, int image_height)
{ return find_codes(FMT_YUY2, src_image, -1, image_width, image_height); }
EXPORT int ocrContainerFindCodeUYVY(const uint8_t *src_image, int image_width, int image_height)
{ return find_codes(FMT_UYVY, src_image, -1, image_width, image_height); }
EXPORT int ocrContainerFindCodeNV12(const uint8_t *src_image, int image_width, int image_height)
{ return find_codes(FMT_NV12, src_image, -1, image_width, image_height); }
EXPORT int ocrContainerFindCodeJPEG(const uint8_t *src_image, int image_length)
{ return find_codes(FMT_JPEG, src_image, image_length, 0, 0); }

EXPORT int ocrContainerGetCodeInfo6346(tContainer6346DataRaw *container_info)
{
    if (!eng.running) return -1;
    if (!eng.ncodes || !container_info) return 0;
    *container_info = eng.codes[0];
    return 1;
}

EXPORT int ocrContainerGetNumCodesRead(void) { return eng.running ? eng.ncodes : -1; }

EXPORT double ocrContainerGetReadTime(void) { return eng.running ? eng.read_ms : -1; }

EXPORT int ocrContainerApplyImageRotation(int rotation_code)
{
    if (!eng.running || rotation_code < 0 || rotation_code > 3) return -1;
    eng.rotation = rotation_code;
    return 1;
}

EXPORT int ocrContainerSetPolygonROI(const int *xy_points, int num_points, int roi_type)
{
    if (!eng.running || num_points < 0 || (num_points > 0 && num_points < 3) || num_points > 64 || (num_points && !xy_points))
        return -1;
    if (num_points) memcpy(eng.roi, xy_points, 2 * num_points * sizeof(int));
    eng.roi_n = num_points;
    eng.roi_type = roi_type;
    return 1;
}

EXPORT int ocrContainerEnableSlantCorrection(int b_enabled)
{
    if (!eng.running) return -1;
    eng.slant = b_enabled != 0;
    return 1;
}
