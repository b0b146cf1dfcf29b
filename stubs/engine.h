/* Stand-in for the native engine that the library's DllImports name: shared declarations.
 * The layouts below follow the VB declarations (Pack 8; natural alignment on x86_64 gives
 * the same offsets). Frame formats are ZalvinorImageInfo.OcrImageFormat by integer value. */
#ifndef ENGINE_H
#define ENGINE_H
#include <stdint.h>
#include <tesseract/capi.h>

#define EXPORT __attribute__((visibility("default")))
#define STR 128

typedef struct {
    int32_t width, height, size, format;
    uint8_t *image;
} tImageDataRaw;

typedef struct {
    char plate_number_ascii[STR];
    uint8_t plate_number_unicode[2 * STR];
    char plate_country[STR], plate_state[STR], plate_category[STR];
    double character_read_confidence[STR];
    double plate_read_confidence, average_characters_height;
    int32_t num_characters, num_rows, roi_id;
    int32_t plate_bounding_box[4];
    int32_t multiplate_rate;
    double ocr_proc_time;
} tPlateDataRaw;

typedef struct {
    int32_t vehicle_direction;
    double vehicle_speed;
    char vehicle_make[STR], vehicle_model[STR], vehicle_color[STR];
} tAnalyticsRaw;

typedef struct {
    int32_t id_ocr;
    int64_t time_stamp_frame, time_counter;
    tPlateDataRaw plate_info;
    tAnalyticsRaw analytic_info;
    tImageDataRaw source_image;
} tEventPlateDataRaw;

typedef struct {
    char container_code[STR], owner_code[STR], serial_code[STR], size_type_code[STR];
    char owner_company[STR], owner_city[STR], owner_country[STR];
    double read_confidence, average_digits_height;
    int32_t control_digit, confidence_correct_code, num_digits;
    int32_t codes_bounding_box[4];
} tContainer6346DataRaw;

_Static_assert(sizeof(tContainer6346DataRaw) == 944, "container layout");

enum { FMT_GRAY8, FMT_RGB, FMT_BMP24, FMT_JPEG, FMT_UYVY, FMT_YUY2, FMT_NV12, FMT_I420, FMT_BAYER_RGGB };

/* A decoded frame: RGB (3 bytes a pixel, R first) and gray, both width x height. */
typedef struct { int w, h; uint8_t *rgb, *gray; } frame_t;

/* One symbol that tesseract read, or a separator: ' ' between words, '\n' between lines. */
typedef struct { char ch; int x0, y0, x1, y1; float conf, word_conf; } sym_t;

/* Grows box (x0, y0, x1, y1; start it at { 1 << 30, 1 << 30, -1, -1 }) to take in q. */
static inline void box_add(int *box, const sym_t *q)
{
    if (q->x0 < box[0]) box[0] = q->x0;
    if (q->y0 < box[1]) box[1] = q->y0;
    if (q->x1 > box[2]) box[2] = q->x1;
    if (q->y1 > box[3]) box[3] = q->y1;
}

int frame_raw_size(int fmt, int w, int h);
int frame_decode(int fmt, const uint8_t *data, int len, int w, int h, frame_t *f);
int frame_rotate(frame_t *f, int code);
void frame_free(frame_t *f);
int frame_inside(int x, int y, const int *xy, int n);
double now_ms(void);
TessBaseAPI *ocr_open(void);
int ocr_read(TessBaseAPI *api, const frame_t *f, sym_t **out);
#endif
