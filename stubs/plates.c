/* Stand-in for the native engine that the library's DllImports name: its plate reader, the calls
 * of ZalvinorAlprApi. It is not that engine; tesseract reads the words (see image.c).
 *
 * Numbers this stand-in chooses:
 *  - at most 4 live instances; ids 1 to 4. Statuses: -1 an id that isn't live or an argument
 *    refused, -2 a frame that can't be decoded, -3 no free instance or tesseract failed.
 *  - a word is a plate when it keeps ocrInitialize's limits on characters, average character
 *    height (pixels) and word confidence (0 to 100, tesseract's).
 *  - motion detection: a frame whose mean absolute gray difference from the previous frame is
 *    below 1 gray level doesn't differ.
 *  - direction: 0 unknown, 1 approaching (box area grew since the same number's last read),
 *    2 moving away (shrank). Speed in km/h: metres between the two box centres, mapped
 *    through dH1 (3x3 row-major, pixels to metres, homogeneous), over the milliseconds
 *    between the two time stamps, times 3600.
 *  - colour: the nearest of white, black, gray (128), red, green, blue and yellow, as pure
 *    0/255 RGB values, to the mean colour of the area above the box: the box's width, from
 *    three box heights to one box height above it (clear of the plate's own frame). Empty when
 *    that area lies wholly above the frame.
 *  - countries: ISO 3166-1 numeric codes; US states: FIPS codes. */
#include <ctype.h>
#include <math.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "engine.h"

#define MAX_INSTANCES 4
#define MAX_PLATES 32
#define MAX_LIST 32

typedef struct { const char *name; int code; } place_t;

static const place_t countries[] = {
    { "Spain", 724 }, { "Portugal", 620 }, { "France", 250 }, { "Germany", 276 }, { "Italy", 380 },
    { "United Kingdom", 826 }, { "Netherlands", 528 }, { "United States", 840 }, { "Canada", 124 },
    { "Mexico", 484 }, { "Brazil", 76 }, { "Australia", 36 }, { NULL, 0 } };
static const place_t states[] = {
    { "Alabama", 1 }, { "Arizona", 4 }, { "California", 6 }, { "Florida", 12 }, { "Illinois", 17 },
    { "New York", 36 }, { "Ohio", 39 }, { "Texas", 48 }, { "Washington", 53 }, { NULL, 0 } };

typedef struct { uint16_t src[STR], rep[STR]; int enabled; } exception_t;
typedef struct { int id, type, n; int xy[2 * 64]; } roi_t;
typedef struct { char number[STR]; int count, box[4]; int64_t ts; } seen_t;

typedef struct {
    int live, mode, country, state;
    TessBaseAPI *api;
    int min_h, max_h, min_conf, min_chars, max_chars, rotation;
    exception_t exc[MAX_LIST]; int nexc;
    roi_t roi[MAX_LIST]; int nroi;
    int mp_min, mp_max, mp_timeout, mp_sample;
    int motion, balance, prev_w, prev_h;
    uint8_t *prev;
    int show[3];            /* by direction: unknown, approaching, moving away */
    int ispeed; double h1[9], p1h, p2h, poh;
    int mmc, mmc_dir, mmc_accuracy;
    double light, read_ms;
    tPlateDataRaw plates[MAX_PLATES]; tAnalyticsRaw analytics[MAX_PLATES]; int nplates;
    seen_t seen[64]; int nseen;
} inst_t;

static inst_t inst[MAX_INSTANCES + 1];
static void (*plate_callback)(tEventPlateDataRaw *, void *);
static void *plate_user_info;

static inst_t *live(int id) { return id >= 1 && id <= MAX_INSTANCES && inst[id].live ? &inst[id] : NULL; }

static const char *place_name(const place_t *t, int code)
{
    for (; t->name; t++) if (t->code == code) return t->name;
    return "";
}

EXPORT int ocrGetWorldCountryStateCode(const char *str_world_name)
{
    for (const place_t *t = countries; t->name; t++) if (str_world_name && !strcasecmp(t->name, str_world_name)) return t->code;
    for (const place_t *t = states; t->name; t++) if (str_world_name && !strcasecmp(t->name, str_world_name)) return t->code;
    return -1;
}

EXPORT int ocrGetMaxNumInstances(void) { return MAX_INSTANCES; }

EXPORT void ocrSetNewPlateResultsCallback(void (*on_new_plate_info)(tEventPlateDataRaw *, void *), void *user_info)
{
    plate_callback = on_new_plate_info;
    plate_user_info = user_info;
}

EXPORT int ocrInitialize(int oper_mode, const int *list_countries_codes, int num_list_countries_codes,
                         const int *list_usa_states_codes, int list_num_usa_states, int same_plate_delay,
                         int same_plate_max_chars_distance, int min_char_height, int max_char_height,
                         int min_global_confidence, int min_character_confidence, int grammar_strict,
                         int min_num_plate_characters, int max_num_plate_characters, int max_slop_angle,
                         int background_mode, int ocr_complexity, int find_plate_dpeth, int detect_multiline_plate,
                         int auto_mode, int reserved)
{
    if (oper_mode != 1 && oper_mode != 2) return -1;
    for (int id = 1; id <= MAX_INSTANCES; id++) {
        inst_t *in = &inst[id];
        if (in->live) continue;
        memset(in, 0, sizeof *in);
        if (!(in->api = ocr_open())) return -3;
        in->live = 1; in->mode = oper_mode;
        in->country = num_list_countries_codes > 0 ? list_countries_codes[0] : -1;
        in->state = list_num_usa_states > 0 ? list_usa_states_codes[0] : -1;
        in->min_h = min_char_height; in->max_h = max_char_height; in->min_conf = min_global_confidence;
        in->min_chars = min_num_plate_characters; in->max_chars = max_num_plate_characters;
        in->show[0] = in->show[1] = in->show[2] = 1;
        return id;
    }
    return -3;
}

EXPORT int ocrInitialized(int id_ocr) { return live(id_ocr) ? 1 : 0; }

EXPORT int ocrShutdown(int id_ocr)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    TessBaseAPIEnd(in->api);
    TessBaseAPIDelete(in->api);
    free(in->prev);
    memset(in, 0, sizeof *in);
    return 1;
}

EXPORT int ocrAddPlateException(int id_ocr, const uint16_t *str_plate_source, const uint16_t *str_plate_replacement,
                                int b_enabled)
{
    inst_t *in = live(id_ocr);
    if (!in || !str_plate_source || !str_plate_replacement) return -1;
    exception_t e = { .enabled = b_enabled != 0 };
    for (int i = 0; i < STR - 1 && str_plate_source[i]; i++) e.src[i] = str_plate_source[i];
    for (int i = 0; i < STR - 1 && str_plate_replacement[i]; i++) e.rep[i] = str_plate_replacement[i];
    int i = 0;
    while (i < in->nexc && memcmp(in->exc[i].src, e.src, sizeof e.src)) i++;
    if (i == MAX_LIST) return -1;
    in->exc[i] = e;
    if (i == in->nexc) in->nexc++;
    return 1;
}

EXPORT int ocrAddPolygonROI(int id_ocr, int roi_id, const int *xy_points, int num_points, int roi_type)
{
    inst_t *in = live(id_ocr);
    if (!in || !xy_points || num_points < 3 || num_points > 64 || in->nroi == MAX_LIST) return -1;
    roi_t *r = &in->roi[in->nroi++];
    r->id = roi_id; r->type = roi_type; r->n = num_points;
    memcpy(r->xy, xy_points, 2 * num_points * sizeof(int));
    return 1;
}

EXPORT int ocrRemovePolygonROI(int id_ocr, int roi_id)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    for (int i = 0; i < in->nroi; i++)
        if (in->roi[i].id == roi_id) {
            in->roi[i] = in->roi[--in->nroi];
            return 1;
        }
    return 0;
}

EXPORT int ocrApplyImageRotation(int id_ocr, int rotation_code)
{
    inst_t *in = live(id_ocr);
    if (!in || rotation_code < 0 || rotation_code > 3) return -1;
    in->rotation = rotation_code;
    return 1;
}

EXPORT int ocrConfigureMultiPlateReader(int id_ocr, int min_num_occurrences, int max_num_occurrences,
                                        int mp_recognition_timeout, int mp_index_return_plate_sample)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    in->mp_min = min_num_occurrences; in->mp_max = max_num_occurrences;
    in->mp_timeout = mp_recognition_timeout; in->mp_sample = mp_index_return_plate_sample;
    return 1;
}

EXPORT int ocrEnableMotionDetection(int id_ocr, int status)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    in->motion = status != 0;
    return 1;
}

EXPORT int ocrEnableMultipleCountriesBalance(int id_ocr, int status)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    in->balance = status != 0;
    return 1;
}

EXPORT int ocrFilterPlateResultByVehicleDirection(int id_ocr, int moving_away, int moving_approaching, int moving_unknown)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    in->show[0] = moving_unknown != 0; in->show[1] = moving_approaching != 0; in->show[2] = moving_away != 0;
    return 1;
}

EXPORT int ocrConfigAnalyticISpeed(int id_ocr, double dP1H, double dP2H, double dPOH, const double *dH1,
                                   const double *dH2, const double *dHO)
{
    inst_t *in = live(id_ocr);
    if (!in || !dH1) return -1;
    in->ispeed = 1;
    in->p1h = dP1H; in->p2h = dP2H; in->poh = dPOH;
    memcpy(in->h1, dH1, sizeof in->h1);
    return 1;
}

EXPORT int ocrConfigAnalyticsMMC(int id_ocr, int vehicle_direction, int minimum_accuracy)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    in->mmc = 1; in->mmc_dir = vehicle_direction; in->mmc_accuracy = minimum_accuracy;
    return 1;
}

/* The colour name of the area above box (x0, y0, x1, y1) in f, or "" when there is none. */
static const char *colour_above(const frame_t *f, const int *box)
{
    static const struct { const char *name; int rgb[3]; } names[] = {
        { "white", { 255, 255, 255 } }, { "black", { 0, 0, 0 } }, { "gray", { 128, 128, 128 } },
        { "red", { 255, 0, 0 } }, { "green", { 0, 255, 0 } }, { "blue", { 0, 0, 255 } }, { "yellow", { 255, 255, 0 } } };
    int bh = box[3] - box[1] + 1, x0 = box[0] < 0 ? 0 : box[0], x1 = box[2] >= f->w ? f->w - 1 : box[2];
    int y1 = box[1] - bh - 1, y0 = box[1] - 3 * bh;
    if (y0 < 0) y0 = 0;
    if (y1 < y0 || x1 < x0) return "";
    double sum[3] = { 0 }, n = (double)(x1 - x0 + 1) * (y1 - y0 + 1);
    for (int y = y0; y <= y1; y++)
        for (int x = x0; x <= x1; x++)
            for (int c = 0; c < 3; c++) sum[c] += f->rgb[3 * (y * f->w + x) + c];
    const char *best = "";
    double best_d = 1e18;
    for (int i = 0; i < 7; i++) {
        double d = 0;
        for (int c = 0; c < 3; c++) d += pow(sum[c] / n - names[i].rgb[c], 2);
        if (d < best_d) { best_d = d; best = names[i].name; }
    }
    return best;
}

EXPORT int ocrAnalyzeMMCAlone(int id_ocr, const tImageDataRaw *src_image, const int *region_rect, int avg_pixels_height,
                              int ocr_vehicle_direction, tAnalyticsRaw *analytics_info)
{
    frame_t f;
    if (!live(id_ocr) || !src_image || !region_rect || !analytics_info) return -1;
    if (frame_decode(src_image->format, src_image->image, src_image->size, src_image->width, src_image->height, &f) < 0)
        return -2;
    memset(analytics_info, 0, sizeof *analytics_info);
    analytics_info->vehicle_direction = ocr_vehicle_direction;
    strcpy(analytics_info->vehicle_color, colour_above(&f, region_rect));
    frame_free(&f);
    return 1;
}

static void map_ground(const double *h, double x, double y, double *gx, double *gy)
{
    double w = h[6] * x + h[7] * y + h[8];
    *gx = (h[0] * x + h[1] * y + h[2]) / w;
    *gy = (h[3] * x + h[4] * y + h[5]) / w;
}

/* Direction and speed of this read of number against its last read; counts the reads. */
static seen_t *track(inst_t *in, const char *number, const int *box, int64_t ts, tAnalyticsRaw *a)
{
    seen_t *s = NULL;
    for (int i = 0; i < in->nseen && i < 64; i++) if (!strcmp(in->seen[i].number, number)) s = &in->seen[i];
    if (!s) {
        s = &in->seen[in->nseen++ % 64];
        memset(s, 0, sizeof *s);
        strcpy(s->number, number);
    } else {
        long area = (long)(box[2] - box[0] + 1) * (box[3] - box[1] + 1);
        long last = (long)(s->box[2] - s->box[0] + 1) * (s->box[3] - s->box[1] + 1);
        a->vehicle_direction = area > last ? 1 : area < last ? 2 : 0;
        if (in->ispeed && ts > s->ts) {
            double ax, ay, bx, by;
            map_ground(in->h1, (s->box[0] + s->box[2]) / 2.0, (s->box[1] + s->box[3]) / 2.0, &ax, &ay);
            map_ground(in->h1, (box[0] + box[2]) / 2.0, (box[1] + box[3]) / 2.0, &bx, &by);
            a->vehicle_speed = hypot(bx - ax, by - ay) / (double)(ts - s->ts) * 3600.0;
        }
    }
    s->count++;
    memcpy(s->box, box, sizeof s->box);
    s->ts = ts;
    return s;
}

static int find(int id, int fmt, const uint8_t *src, int len, int w, int h, int64_t ts, int64_t counter)
{
    inst_t *in = live(id);
    frame_t f;
    double start = now_ms();
    if (!in) return -1;
    if (frame_decode(fmt, src, len, w, h, &f) < 0) return -2;
    tImageDataRaw source = { f.w, f.h, len >= 0 ? len : frame_raw_size(fmt, w, h), fmt, (uint8_t *)src };
    frame_rotate(&f, in->rotation);
    double light = 0, diff = 0;
    int same_shape = in->prev && in->prev_w == f.w && in->prev_h == f.h;
    for (int i = 0; i < f.w * f.h; i++) {
        light += f.gray[i];
        if (same_shape) diff += abs(f.gray[i] - in->prev[i]);
    }
    in->light = light / (f.w * f.h);
    int still = in->motion && same_shape && diff / (f.w * f.h) < 1.0;
    free(in->prev);
    in->prev = f.gray; in->prev_w = f.w; in->prev_h = f.h;
    in->nplates = 0;
    sym_t *s = NULL;
    int n = still ? 0 : ocr_read(in->api, &f, &s);
    f.gray = NULL;   /* kept as the previous frame */
    for (int i = 0; i < n && in->nplates < MAX_PLATES;) {
        int j = i, ok = 1, box[4] = { 1 << 30, 1 << 30, -1, -1 };
        double heights = 0;
        char number[STR];
        tPlateDataRaw p = { 0 };
        tAnalyticsRaw a = { 0 };
        for (; j < n && s[j].ch != ' ' && s[j].ch != '\n'; j++) {
            if (!isalnum((unsigned char)s[j].ch) || j - i >= STR - 1) ok = 0;
            else number[j - i] = s[j].ch, p.character_read_confidence[j - i] = s[j].conf;
            heights += s[j].y1 - s[j].y0 + 1;
            box_add(box, &s[j]);
        }
        int len_word = j - i;
        double avg_h = len_word ? heights / len_word : 0, conf = len_word ? s[i].word_conf : 0;
        i = j + 1;
        if (!ok || len_word < in->min_chars || len_word > in->max_chars || avg_h < in->min_h || avg_h > in->max_h ||
            conf < in->min_conf)
            continue;
        number[len_word] = 0;
        p.roi_id = -1;
        if (in->nroi) {
            int cx = (box[0] + box[2]) / 2, cy = (box[1] + box[3]) / 2, k = 0;
            while (k < in->nroi && !frame_inside(cx, cy, in->roi[k].xy, in->roi[k].n)) k++;
            if (k == in->nroi) continue;
            p.roi_id = in->roi[k].id;
        }
        uint16_t *unicode = (uint16_t *)p.plate_number_unicode;
        int nchars = len_word;
        for (int k = 0; k < len_word; k++) unicode[k] = (uint8_t)number[k];
        for (int e = 0; e < in->nexc; e++)
            if (in->exc[e].enabled && !memcmp(in->exc[e].src, unicode, sizeof in->exc[e].src)) {
                memcpy(unicode, in->exc[e].rep, sizeof in->exc[e].rep);
                for (nchars = 0; unicode[nchars]; nchars++) number[nchars] = unicode[nchars] < 128 ? unicode[nchars] : '?';
                number[nchars] = 0;
                break;
            }
        seen_t *seen = track(in, number, box, ts, &a);
        if (seen->count < in->mp_min || !in->show[a.vehicle_direction]) continue;
        if (in->mmc) strcpy(a.vehicle_color, colour_above(&f, box));
        strcpy(p.plate_number_ascii, number);
        strcpy(p.plate_country, place_name(countries, in->country));
        strcpy(p.plate_state, place_name(states, in->state));
        p.plate_read_confidence = conf;
        p.average_characters_height = avg_h;
        p.num_characters = nchars;
        p.num_rows = 1;
        memcpy(p.plate_bounding_box, box, sizeof box);
        p.multiplate_rate = seen->count;
        p.ocr_proc_time = now_ms() - start;
        in->plates[in->nplates] = p;
        in->analytics[in->nplates++] = a;
    }
    free(s);
    frame_free(&f);
    in->read_ms = now_ms() - start;
    if (in->mode == 2 && plate_callback)
        for (int k = 0; k < in->nplates; k++) {
            tEventPlateDataRaw ev = { id, ts, counter, in->plates[k], in->analytics[k], source };
            plate_callback(&ev, plate_user_info);
        }
    return in->nplates;
}

#define RAW_FINDER(name, fmt) \
    EXPORT int name(int id_ocr, const uint8_t *src_image, int image_width, int image_height, int64_t time_stamp_frame, \
                    int64_t time_counter) \
    { return find(id_ocr, fmt, src_image, -1, image_width, image_height, time_stamp_frame, time_counter); }
#define ENCODED_FINDER(name, fmt) \
    EXPORT int name(int id_ocr, const uint8_t *src_image, int image_length, int64_t time_stamp_frame, int64_t time_counter) \
    { return find(id_ocr, fmt, src_image, image_length, 0, 0, time_stamp_frame, time_counter); }

RAW_FINDER(ocrFindPlatesGray8, FMT_GRAY8)
RAW_FINDER(ocrFindPlatesRGB, FMT_RGB)
RAW_FINDER(ocrFindPlatesUYVY, FMT_UYVY)
RAW_FINDER(ocrFindPlatesYUY2, FMT_YUY2)
RAW_FINDER(ocrFindPlatesI420, FMT_I420)
RAW_FINDER(ocrFindPlatesNV12, FMT_NV12)
RAW_FINDER(ocrFindPlatesBAYER_RGGB, FMT_BAYER_RGGB)
ENCODED_FINDER(ocrFindPlatesJPEG, FMT_JPEG)
ENCODED_FINDER(ocrFindPlatesBMP24, FMT_BMP24)

EXPORT int ocrGetSceneLightIntensity(int id_ocr)
{
    inst_t *in = live(id_ocr);
    return in ? (int)(in->light + 0.5) : -1;
}

EXPORT double ocrGetReadTime(int id_ocr)
{
    inst_t *in = live(id_ocr);
    return in ? in->read_ms : -1;
}

EXPORT int ocrGetNumPlatesRead(int id_ocr)
{
    inst_t *in = live(id_ocr);
    return in ? in->nplates : -1;
}

EXPORT int ocrGetPlateInfo(int id_ocr, int index_plate, tPlateDataRaw *plate_info, tAnalyticsRaw *analytics_info)
{
    inst_t *in = live(id_ocr);
    if (!in) return -1;
    if (index_plate < 0 || index_plate >= in->nplates) return 0;
    *plate_info = in->plates[index_plate];
    *analytics_info = in->analytics[index_plate];
    return 1;
}
