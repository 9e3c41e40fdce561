/* Stand-in for the reading engine of pelrarix_ocr.dll, which can't be had: not the real engine.
 * Frames are turned into grey pixels and handed to tesseract (page segmentation mode 6, A-Z and 0-9);
 * each text line is a plate candidate that the instance's settings filter. */
#include <ctype.h>
#include <math.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <tesseract/capi.h>
#include "pelrarix_ocr.h"

#define MAX_PLATES 16
#define MAX_LINE 32 /* 128 box integers, 4 a character */
#define MAX_ROIS 8
#define MAX_SEEN 64

/* The stand-in's country table: code, name and plate pattern (9 a digit, L a letter, else literal). */
static const struct { int code; const char *name, *pattern; } countries[] = {
    { 724, "Spain", "9999 LLL" },        { 250, "France", "LL-999-LL" }, { 380, "Italy", "LL 999LL" },
    { 826, "United Kingdom", "LL99 LLL" }, { 620, "Portugal", "99-LL-99" }, { 528, "Netherlands", "99-LLL-9" },
};
#define NUM_COUNTRIES (int)(sizeof countries / sizeof countries[0])

/* Colour names for the vehicle colour, nearest to the mean colour around the plate. */
static const struct { const char *name; int rgb[3]; } palette[] = {
    { "black", { 0, 0, 0 } }, { "white", { 255, 255, 255 } }, { "grey", { 128, 128, 128 } },
    { "red", { 200, 30, 30 } }, { "green", { 40, 160, 40 } }, { "blue", { 40, 60, 200 } },
    { "yellow", { 230, 210, 40 } },
};

typedef struct { unsigned char *rgb, *grey; int width, height; int64_t time_stamp, time_counter; } frame_t;
typedef struct queued { frame_t frame; struct queued *next; } queued_t;
typedef struct { char text[MAX_LINE + 1]; int box[4], count; } track_t;
typedef struct { char text[MAX_LINE + 1]; int64_t time_stamp; } seen_t;
typedef struct { int id, type, num_points, xy[12]; } roi_t;
typedef struct { char text[MAX_LINE + 1]; double conf[MAX_LINE]; int boxes[MAX_LINE][4], n; } line_t;

typedef struct {
    int used, mode, countries[32], num_countries, same_plate_delay, same_plate_distance, min_char_height,
        max_char_height, min_global_confidence, min_character_confidence, grammar_strict, min_chars, max_chars;
    int max_slop_angle, background_mode, ocr_complexity, find_plate_depth, detect_multiline, finder_extra, reserved;
    int mp_min, mp_max, mp_timeout, mp_sample, rotation, resize_width, resize_height, keep[3], mmc_on;
    tInitMMC mmc;
    roi_t rois[MAX_ROIS];
    int num_rois;
    TessBaseAPI *tess;
    tPlateData plates[MAX_PLATES];
    tAnalytics analytics[MAX_PLATES];
    int num_plates, num_tracks, num_seen;
    double read_time;
    track_t tracks[MAX_PLATES]; /* the plates read in the previous frame */
    seen_t seen[MAX_SEEN];      /* the plates reported, for same_plate_delay */
    pthread_mutex_t lock;
    pthread_cond_t wake;
    pthread_t worker;
    queued_t *queue;
    int stop;
} instance_t;

static instance_t instances[MAX_INSTANCES];
static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER, debug_lock = PTHREAD_MUTEX_INITIALIZER;
static void (*plate_callback)(tEventPlateData *, void *);
static void *callback_user;
static FILE *debug_file;

static instance_t *get(int id) { return id >= 1 && id <= MAX_INSTANCES && instances[id - 1].used ? &instances[id - 1] : NULL; }

static double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

static int country_index(int code)
{
    for (int i = 0; i < NUM_COUNTRIES; i++)
        if (countries[i].code == code) return i;
    return -1;
}

/* 1 when the plate fits the pattern; formatted gets the plate laid out by it. */
static int fits(const char *plate, const char *pattern, char *formatted)
{
    for (; *pattern; pattern++) {
        if (!isalnum((unsigned char)*pattern)) {
            *formatted++ = *pattern;
            continue;
        }
        int c = (unsigned char)*plate;
        if (!c || (*pattern == '9' ? !isdigit(c) : *pattern == 'L' ? !isalpha(c) : c != *pattern)) return 0;
        *formatted++ = *plate++;
    }
    *formatted = 0;
    return *plate == 0;
}

static int edit_distance(const char *a, const char *b)
{
    int la = (int)strlen(a), lb = (int)strlen(b), d[MAX_LINE + 1][MAX_LINE + 1];
    for (int i = 0; i <= la; i++)
        for (int j = 0; j <= lb; j++) {
            d[i][j] = i ? i + j : j;
            if (!i || !j) continue;
            int sub = d[i - 1][j - 1] + (a[i - 1] != b[j - 1]), del = d[i - 1][j] + 1, ins = d[i][j - 1] + 1;
            d[i][j] = sub < del ? (sub < ins ? sub : ins) : (del < ins ? del : ins);
        }
    return d[la][lb];
}

static int inside(const roi_t *r, int x, int y)
{
    int in = 0;
    for (int i = 0, j = r->num_points - 1; i < r->num_points; j = i++) {
        int xi = r->xy[2 * i], yi = r->xy[2 * i + 1], xj = r->xy[2 * j], yj = r->xy[2 * j + 1];
        if ((yi > y) != (yj > y) && x < (double)(xj - xi) * (y - yi) / (yj - yi) + xi) in = !in;
    }
    return in;
}

/* Moving down or growing is approaching, up or shrinking is away. */
static int direction(const int *was, const int *box)
{
    int moved = (box[1] + box[3]) - (was[1] + was[3]) + (box[3] - box[1]) - (was[3] - was[1]);
    return moved > 0 ? APPROACHING : moved < 0 ? AWAY : UNKNOWN_DIRECTION;
}

/* The palette name nearest to the mean colour of the ring between half and twice the plate's
 * height around its box. */
static const char *colour_around(const frame_t *f, const int *box)
{
    int h = box[3] - box[1], best = 0;
    double sum[3] = { 0 }, least = INFINITY;
    long n = 0;
    for (int y = box[1] - 2 * h; y <= box[3] + 2 * h; y++)
        for (int x = box[0] - 2 * h; x <= box[2] + 2 * h; x++) {
            if (x < 0 || y < 0 || x >= f->width || y >= f->height
                || (x >= box[0] - h / 2 && x <= box[2] + h / 2 && y >= box[1] - h / 2 && y <= box[3] + h / 2))
                continue;
            for (int c = 0; c < 3; c++) sum[c] += f->rgb[(y * f->width + x) * 3 + c];
            n++;
        }
    if (!n) return "";
    for (int i = 0; i < (int)(sizeof palette / sizeof palette[0]); i++) {
        double d = 0;
        for (int c = 0; c < 3; c++) d += pow(sum[c] / n - palette[i].rgb[c], 2);
        if (d < least) least = d, best = i;
    }
    return palette[best].name;
}

static void to_utf16(uint16_t *dst, const char *src) { while ((*dst++ = (unsigned char)*src++)) ; }

/* Applies the instance's settings to one text line and, when it is reported, adds its records. */
static void consider(instance_t *in, const frame_t *f, const line_t *c, track_t *tracks, int *num_tracks)
{
    int box[4] = { f->width, f->height, 0, 0 }, country = -1, k;
    double conf = 0, height = 0;
    char formatted[2 * MAX_LINE];
    if (c->n < in->min_chars || c->n > in->max_chars || in->num_plates >= MAX_PLATES || *num_tracks >= MAX_PLATES)
        return;
    for (int i = 0; i < c->n; i++) {
        const int *b = c->boxes[i];
        conf += c->conf[i] / c->n;
        height += (double)(b[3] - b[1]) / c->n;
        box[0] = b[0] < box[0] ? b[0] : box[0], box[1] = b[1] < box[1] ? b[1] : box[1];
        box[2] = b[2] > box[2] ? b[2] : box[2], box[3] = b[3] > box[3] ? b[3] : box[3];
    }
    if (conf < in->min_global_confidence) return;
    for (k = 0; k < in->num_countries && country < 0; k++)
        if (fits(c->text, countries[in->countries[k]].pattern, formatted)) country = in->countries[k];
    if (country < 0 && in->grammar_strict) return;

    /* tracked from frame to frame by the plate's text */
    const track_t *was = NULL;
    for (k = 0; k < in->num_tracks; k++)
        if (!strcmp(in->tracks[k].text, c->text)) was = &in->tracks[k];
    track_t *t = &tracks[(*num_tracks)++];
    strcpy(t->text, c->text);
    memcpy(t->box, box, sizeof box);
    t->count = was ? was->count + 1 : 1;
    if (t->count < in->mp_min) return;
    int dir = was ? direction(was->box, box) : UNKNOWN_DIRECTION;
    if (!in->keep[dir]) return;

    int cx = (box[0] + box[2]) / 2, cy = (box[1] + box[3]) / 2, roi_id = -1, crossing = 0, plate_rois = 0;
    for (k = 0; k < in->num_rois; k++) {
        const roi_t *r = &in->rois[k];
        if (r->type == ROI_LICENSE_PLATES) {
            plate_rois = 1;
            if (roi_id < 0 && inside(r, cx, cy)) roi_id = r->id;
        } else if (was && !crossing) {
            crossing = inside(r, cx, cy) - inside(r, (was->box[0] + was->box[2]) / 2, (was->box[1] + was->box[3]) / 2);
        }
    }
    if (plate_rois && roi_id < 0) return;

    if (in->same_plate_delay > 0) {
        for (k = 0; k < in->num_seen && k < MAX_SEEN; k++)
            if (f->time_stamp - in->seen[k].time_stamp <= in->same_plate_delay * 1000LL
                && edit_distance(in->seen[k].text, c->text) <= in->same_plate_distance)
                return;
        seen_t *s = &in->seen[in->num_seen++ % MAX_SEEN];
        strcpy(s->text, c->text);
        s->time_stamp = f->time_stamp;
    }

    tPlateData *p = &in->plates[in->num_plates];
    tAnalytics *a = &in->analytics[in->num_plates++];
    char extended[64];
    memset(p, 0, sizeof *p);
    memset(a, 0, sizeof *a);
    strcpy(p->plate_number_ascii, c->text);
    to_utf16(p->plate_number_unicode, c->text);
    strcpy(p->plate_country, countries[country >= 0 ? country : in->countries[0]].name);
    p->plate_country_confidence = country >= 0 ? 100 : 0;
    to_utf16(p->plate_formatted, country >= 0 ? formatted : c->text);
    snprintf(extended, sizeof extended, "{\"reader\":\"tesseract\",\"psm\":6,\"fits\":%d}", country >= 0);
    to_utf16(p->extended_info, extended);
    for (int i = 0; i < c->n; i++) {
        p->character_read_confidence[i] = c->conf[i];
        memcpy(p->character_bounding_box + 4 * i, c->boxes[i], sizeof c->boxes[i]);
    }
    p->plate_read_confidence = conf;
    p->average_characters_height = height;
    p->num_characters = c->n;
    p->num_rows = 1;
    p->roi_id = roi_id;
    memcpy(p->plate_bounding_box, box, sizeof box);
    p->multiplate_rate = t->count;
    a->grammar_strict_match = country >= 0;
    a->roi_crossing = crossing;
    if (in->mmc_on) {
        double start = now_ms();
        a->vehicle_direction = dir;
        strcpy(a->vehicle_color, colour_around(f, box));
        a->mmc_proc_time = now_ms() - start;
    }
}

static TessBaseAPI *start_tesseract(void)
{
    TessBaseAPI *tess = TessBaseAPICreate();
    if (TessBaseAPIInit3(tess, NULL, "eng") != 0) {
        TessBaseAPIDelete(tess);
        return NULL;
    }
    TessBaseAPISetVariable(tess, "tessedit_char_whitelist", "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789");
    TessBaseAPISetVariable(tess, "debug_file", "/dev/null");
    TessBaseAPISetPageSegMode(tess, PSM_SINGLE_BLOCK);
    return tess;
}

/* Reads one frame into the instance's results; the caller holds its lock. */
static void read_frame(instance_t *in, const frame_t *f)
{
    double start = now_ms();
    track_t tracks[MAX_PLATES];
    int num_tracks = 0, have = 0, b[4];
    line_t line;
    in->num_plates = 0;
    if (!in->tess) in->tess = start_tesseract();
    if (in->tess) {
        TessBaseAPISetImage(in->tess, f->grey, f->width, f->height, 1, f->width);
        TessBaseAPISetSourceResolution(in->tess, 300);
        TessResultIterator *it = TessBaseAPIRecognize(in->tess, NULL) == 0 ? TessBaseAPIGetIterator(in->tess) : NULL;
        TessPageIterator *page = it ? TessResultIteratorGetPageIterator(it) : NULL;
        if (it) do {
            char *symbol = TessResultIteratorGetUTF8Text(it, RIL_SYMBOL);
            if (TessPageIteratorIsAtBeginningOf(page, RIL_TEXTLINE)) {
                if (have) consider(in, f, &line, tracks, &num_tracks);
                memset(&line, 0, sizeof line);
                have = 1;
            }
            if (symbol && isalnum((unsigned char)symbol[0])
                && TessPageIteratorBoundingBox(page, RIL_SYMBOL, &b[0], &b[1], &b[2], &b[3])) {
                double conf = TessResultIteratorConfidence(it, RIL_SYMBOL);
                int h = b[3] - b[1];
                if (h >= in->min_char_height && h <= in->max_char_height && conf * 10 >= in->min_character_confidence
                    && line.n < MAX_LINE) {
                    line.text[line.n] = symbol[0];
                    line.conf[line.n] = conf;
                    memcpy(line.boxes[line.n++], b, sizeof b);
                }
            }
            TessDeleteText(symbol);
        } while (TessResultIteratorNext(it, RIL_SYMBOL));
        if (have) consider(in, f, &line, tracks, &num_tracks);
        if (it) TessResultIteratorDelete(it);
    }
    memcpy(in->tracks, tracks, sizeof tracks);
    in->num_tracks = num_tracks;
    in->read_time = now_ms() - start;
    for (int i = 0; i < in->num_plates; i++) in->plates[i].ocr_proc_time = in->read_time;
    pthread_mutex_lock(&debug_lock);
    if (debug_file) {
        fprintf(debug_file, "%lld", (long long)f->time_stamp);
        for (int i = 0; i < in->num_plates; i++) fprintf(debug_file, " %s", in->plates[i].plate_number_ascii);
        fputc('\n', debug_file);
        fflush(debug_file);
    }
    pthread_mutex_unlock(&debug_lock);
}

/* Turns and scales the pixels ("RGB" or "I") by the instance's rotation and resizing. */
static void transform(const instance_t *in, unsigned char **pixels, const char *map, int *width, int *height)
{
    static const double degrees[] = { 0, 90, 270, 180 };
    MagickWand *wand = wand_from(*pixels, *width, *height, map);
    if (in->rotation) wand_rotate(wand, degrees[in->rotation]);
    double w = MagickGetImageWidth(wand), h = MagickGetImageHeight(wand);
    if (in->resize_width > 0 && (w > in->resize_width || h > in->resize_height)) {
        double scale = fmin(in->resize_width / w, in->resize_height / h);
        MagickResizeImage(wand, fmax(1, round(w * scale)), fmax(1, round(h * scale)), LanczosFilter, 1.0);
    }
    free(*pixels);
    *pixels = wand_pixels(wand, map, width, height);
    DestroyMagickWand(wand);
}

static void *worker(void *arg)
{
    instance_t *in = arg;
    pthread_mutex_lock(&in->lock);
    for (;;) {
        while (!in->queue && !in->stop) pthread_cond_wait(&in->wake, &in->lock);
        if (in->stop) break;
        queued_t *q = in->queue;
        in->queue = q->next;
        read_frame(in, &q->frame);
        int n = in->num_plates;
        tEventPlateData *events = calloc(n ? n : 1, sizeof *events);
        for (int i = 0; i < n; i++) {
            tEventPlateData *e = &events[i];
            e->id_ocr = (int)(in - instances) + 1;
            e->time_stamp_frame = q->frame.time_stamp;
            e->time_counter = q->frame.time_counter;
            e->plate_info = in->plates[i];
            e->analytic_info = in->analytics[i];
            e->source_image = (tImageData){ q->frame.width, q->frame.height, q->frame.width * q->frame.height * 3,
                                            IMAGE_RGB, q->frame.rgb };
        }
        void (*callback)(tEventPlateData *, void *) = plate_callback;
        void *user = callback_user;
        pthread_mutex_unlock(&in->lock);
        for (int i = 0; i < n && callback; i++) callback(&events[i], user);
        free(events);
        free(q->frame.rgb);
        free(q->frame.grey);
        free(q);
        pthread_mutex_lock(&in->lock);
    }
    pthread_mutex_unlock(&in->lock);
    return NULL;
}

static int find(int id, int format, const unsigned char *src, int length, int width, int height, int64_t time_stamp,
                int64_t time_counter)
{
    instance_t *in = get(id);
    frame_t f = { NULL, NULL, width, height, time_stamp, time_counter };
    int found = 0;
    if (!in) return 0;
    f.rgb = decode_frame(format, src, length, &f.width, &f.height, &f.grey);
    if (f.rgb && (in->rotation || in->resize_width > 0)) {
        int w = f.width, h = f.height;
        transform(in, &f.grey, "I", &w, &h);
        transform(in, &f.rgb, "RGB", &f.width, &f.height);
    }
    pthread_mutex_lock(&in->lock);
    if (f.rgb && in->mode == MODE_ASYNCHRONOUS) {
        queued_t **tail = &in->queue;
        while (*tail) tail = &(*tail)->next;
        *tail = calloc(1, sizeof **tail);
        (*tail)->frame = f;
        pthread_cond_signal(&in->wake);
        pthread_mutex_unlock(&in->lock);
        return 0;
    }
    if (f.rgb) read_frame(in, &f); else in->num_plates = 0;
    found = in->num_plates;
    pthread_mutex_unlock(&in->lock);
    free(f.rgb);
    free(f.grey);
    return found;
}

#define FIND_SIZED(name, format) \
    int name(int id, const unsigned char *src, int width, int height, int64_t stamp, int64_t counter) \
    { return find(id, format, src, 0, width, height, stamp, counter); }
#define FIND_FILE(name, format) \
    int name(int id, const unsigned char *src, int length, int64_t stamp, int64_t counter) \
    { return find(id, format, src, length, 0, 0, stamp, counter); }
FIND_SIZED(ocrFindPlatesGray8, IMAGE_GRAY8)
FIND_SIZED(ocrFindPlatesRGB, IMAGE_RGB)
FIND_SIZED(ocrFindPlatesUYVY, IMAGE_UYVY)
FIND_SIZED(ocrFindPlatesYUY2, IMAGE_YUY2)
FIND_SIZED(ocrFindPlatesI420, IMAGE_I420)
FIND_SIZED(ocrFindPlatesNV12, IMAGE_NV12)
FIND_SIZED(ocrFindPlatesNV21, IMAGE_NV21)
FIND_SIZED(ocrFindPlatesBAYER_RGGB, IMAGE_BAYER_RGGB)
FIND_FILE(ocrFindPlatesJPEG, IMAGE_JPEG)
FIND_FILE(ocrFindPlatesBMP24, IMAGE_BMP24)

int ocrGetMaxNumInstances(void) { return MAX_INSTANCES; }

int ocrGetRegionId(void) { return REGION_ID; }

int ocrGetCodesCountriesAvailable(int *codes)
{
    for (int i = 0; i < NUM_COUNTRIES && codes; i++) codes[i] = countries[i].code;
    return NUM_COUNTRIES;
}

int ocrGetWorldCountryStateCode(const char *name)
{
    for (int i = 0; i < NUM_COUNTRIES && name; i++)
        if (!strcasecmp(countries[i].name, name)) return countries[i].code;
    return 0;
}

/* This stands in for the licence server, so every feature is refused. */
int ocrGetFeatureLicenseStatus(int code_feature) { (void)code_feature; return 0; }

int ocrInitialize(int oper_mode, const int *codes, int num_codes, const int *states, int num_states,
                  int same_plate_delay, int same_plate_max_chars_distance, int min_char_height, int max_char_height,
                  int min_global_confidence, int min_character_confidence, int grammar_strict,
                  int min_num_plate_characters, int max_num_plate_characters, int max_slop_angle, int background_mode,
                  int ocr_complexity, int find_plate_depth, int detect_multiline_plate, int enable_plates_finder_extra,
                  int reserved)
{
    int table[32], id = 0;
    (void)states, (void)num_states; /* the table holds no states */
    if ((oper_mode != MODE_SYNCHRONOUS && oper_mode != MODE_ASYNCHRONOUS) || !codes || num_codes < 1 || num_codes > 32
        || min_num_plate_characters < 3 || min_num_plate_characters > 16 || ocr_complexity < 1 || ocr_complexity > 3)
        return 0;
    for (int k = 0; k < num_codes; k++)
        if ((table[k] = country_index(codes[k])) < 0) return 0;
    pthread_mutex_lock(&table_lock);
    for (int i = 0; i < MAX_INSTANCES && !id; i++)
        if (!instances[i].used) id = i + 1;
    if (id) {
        instance_t *in = &instances[id - 1];
        memset(in, 0, sizeof *in);
        in->mode = oper_mode;
        memcpy(in->countries, table, num_codes * sizeof(int));
        in->num_countries = num_codes;
        in->same_plate_delay = same_plate_delay, in->same_plate_distance = same_plate_max_chars_distance;
        in->min_char_height = min_char_height, in->max_char_height = max_char_height;
        in->min_global_confidence = min_global_confidence, in->min_character_confidence = min_character_confidence;
        in->grammar_strict = grammar_strict, in->min_chars = min_num_plate_characters;
        in->max_chars = max_num_plate_characters > 0 ? max_num_plate_characters : MAX_PLATE_CHARS;
        in->max_slop_angle = max_slop_angle, in->background_mode = background_mode, in->ocr_complexity = ocr_complexity;
        in->find_plate_depth = find_plate_depth, in->detect_multiline = detect_multiline_plate;
        in->finder_extra = enable_plates_finder_extra, in->reserved = reserved;
        in->mp_min = 1, in->mp_max = 3, in->mp_timeout = 10;
        in->keep[UNKNOWN_DIRECTION] = in->keep[APPROACHING] = in->keep[AWAY] = 1;
        pthread_mutex_init(&in->lock, NULL);
        pthread_cond_init(&in->wake, NULL);
        if (oper_mode == MODE_ASYNCHRONOUS) pthread_create(&in->worker, NULL, worker, in);
        in->used = 1;
    }
    pthread_mutex_unlock(&table_lock);
    return id;
}

int ocrInitialized(int id) { return get(id) != NULL; }

int ocrShutdown(int id)
{
    pthread_mutex_lock(&table_lock);
    instance_t *in = get(id);
    if (in) {
        if (in->mode == MODE_ASYNCHRONOUS) {
            pthread_mutex_lock(&in->lock);
            in->stop = 1;
            pthread_cond_signal(&in->wake);
            pthread_mutex_unlock(&in->lock);
            pthread_join(in->worker, NULL);
        }
        for (queued_t *q = in->queue, *next; q; q = next) {
            next = q->next;
            free(q->frame.rgb);
            free(q->frame.grey);
            free(q);
        }
        if (in->tess) TessBaseAPIDelete(in->tess);
        pthread_mutex_destroy(&in->lock);
        pthread_cond_destroy(&in->wake);
        memset(in, 0, sizeof *in);
    }
    pthread_mutex_unlock(&table_lock);
    return in != NULL;
}

void ocrSetNewPlateResultsCallback(void (*on_new_plate_info)(tEventPlateData *, void *), void *user_info)
{
    plate_callback = on_new_plate_info;
    callback_user = user_info;
}

int ocrConfigureMultiPlateReader(int id, int min_num_occurrences, int max_num_occurrences, int mp_recognition_timeout,
                                 int mp_index_return_plate_sample)
{
    instance_t *in = get(id);
    if (!in || min_num_occurrences < 1 || min_num_occurrences > max_num_occurrences) return 0;
    pthread_mutex_lock(&in->lock);
    in->mp_min = min_num_occurrences, in->mp_max = max_num_occurrences;
    in->mp_timeout = mp_recognition_timeout, in->mp_sample = mp_index_return_plate_sample;
    pthread_mutex_unlock(&in->lock);
    return 1;
}

double ocrGetReadTime(int id)
{
    instance_t *in = get(id);
    return in ? in->read_time : 0;
}

int ocrGetNumPlatesRead(int id)
{
    instance_t *in = get(id);
    return in ? in->num_plates : 0;
}

int ocrGetPlateInfo(int id, int index_plate, tPlateData *plate_info, tAnalytics *analytics_info)
{
    instance_t *in = get(id);
    int ok = 0;
    if (!in) return 0;
    pthread_mutex_lock(&in->lock);
    if (index_plate >= 0 && index_plate < in->num_plates) {
        if (plate_info) *plate_info = in->plates[index_plate];
        if (analytics_info) *analytics_info = in->analytics[index_plate];
        ok = 1;
    }
    pthread_mutex_unlock(&in->lock);
    return ok;
}

int ocrAddPolygonROI(int id, int roi_id, const int *xy_points, int num_points, int roi_type)
{
    instance_t *in = get(id);
    int result = 0;
    if (!in) return ERR_INSTANCE;
    if (!xy_points || num_points < 3 || num_points > 6) return ERR_POINTS;
    if (roi_type != ROI_LICENSE_PLATES && roi_type != ROI_VEHICLE_OUT) return ERR_ROI_TYPE;
    pthread_mutex_lock(&in->lock);
    for (int k = 0; k < in->num_rois; k++)
        if (in->rois[k].id == roi_id) result = ERR_ROI_ID;
    if (!result && in->num_rois == MAX_ROIS) result = ERR_FULL;
    if (!result) {
        roi_t *r = &in->rois[in->num_rois++];
        r->id = roi_id, r->type = roi_type, r->num_points = num_points;
        memcpy(r->xy, xy_points, 2 * num_points * sizeof(int));
    }
    pthread_mutex_unlock(&in->lock);
    return result;
}

int ocrRemovePolygonROI(int id, int roi_id)
{
    instance_t *in = get(id);
    int result = ERR_ROI_ID;
    if (!in) return ERR_INSTANCE;
    pthread_mutex_lock(&in->lock);
    for (int k = 0; k < in->num_rois; k++)
        if (in->rois[k].id == roi_id) {
            in->rois[k] = in->rois[--in->num_rois];
            result = 0;
            break;
        }
    pthread_mutex_unlock(&in->lock);
    return result;
}

int ocrApplyImageRotation(int id, int rotation_code)
{
    instance_t *in = get(id);
    if (!in) return ERR_INSTANCE;
    if (rotation_code < 0 || rotation_code > 3) return ERR_VALUE;
    in->rotation = rotation_code;
    return 0;
}

int ocrApplyImageResizing(int id, int new_width, int new_height)
{
    instance_t *in = get(id);
    if (!in) return ERR_INSTANCE;
    if (new_width <= 0 || new_height <= 0) return ERR_VALUE;
    in->resize_width = new_width, in->resize_height = new_height;
    return 0;
}

int ocrFilterPlateResultByVehicleDirection(int id, int moving_away, int moving_approaching, int moving_unknown)
{
    instance_t *in = get(id);
    if (!in) return ERR_INSTANCE;
    pthread_mutex_lock(&in->lock);
    in->keep[AWAY] = moving_away, in->keep[APPROACHING] = moving_approaching, in->keep[UNKNOWN_DIRECTION] = moving_unknown;
    pthread_mutex_unlock(&in->lock);
    return 0;
}

int ocrConfigAnalyticsMMC(int id, const tInitMMC *init_info, const char *path_mmc_data)
{
    instance_t *in = get(id);
    struct stat st;
    if (!in) return ERR_INSTANCE;
    if (!init_info || !path_mmc_data || stat(path_mmc_data, &st) != 0 || !S_ISDIR(st.st_mode)) return ERR_VALUE;
    pthread_mutex_lock(&in->lock);
    in->mmc = *init_info;
    in->mmc_on = 1;
    pthread_mutex_unlock(&in->lock);
    return 0;
}

/* A path opens that text file for appending; an empty name (or none) turns it off. */
int ocrDebugFileName(const char *str_file_name_dbg)
{
    int result = 1;
    pthread_mutex_lock(&debug_lock);
    if (debug_file) fclose(debug_file);
    debug_file = NULL;
    if (str_file_name_dbg && *str_file_name_dbg && !(debug_file = fopen(str_file_name_dbg, "a"))) result = ERR_VALUE;
    pthread_mutex_unlock(&debug_lock);
    return result;
}
