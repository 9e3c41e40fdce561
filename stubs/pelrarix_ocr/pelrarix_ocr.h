/* Stand-in for the native licence-plate engine pelrarix_ocr.dll, which can't be had: not the real
 * engine. Reading is handed to tesseract, the image work to ImageMagick's MagickWand.
 * The structs mirror the raw layouts of src/ZalvinorAlprApi.vb and src/ZallaTixUtils.vb (Pack 8). */
#ifndef PELRARIX_OCR_H
#define PELRARIX_OCR_H

#include <stdint.h>
#include <wand/MagickWand.h>

/* OcrImageFormat codes of ZalvinorImageInfo */
enum { IMAGE_GRAY8, IMAGE_RGB, IMAGE_BMP24, IMAGE_JPEG, IMAGE_UYVY, IMAGE_YUY2, IMAGE_NV12, IMAGE_I420,
       IMAGE_BAYER_RGGB, IMAGE_NV21 };
enum { MODE_SYNCHRONOUS = 1, MODE_ASYNCHRONOUS = 2 };
enum { ROI_LICENSE_PLATES = 1, ROI_VEHICLE_OUT = 2 };
enum { UNKNOWN_DIRECTION = 0, APPROACHING = 1, AWAY = 2 };
/* negative results of the settings calls */
enum { ERR_INSTANCE = -1, ERR_POINTS = -2, ERR_ROI_ID = -3, ERR_ROI_TYPE = -4, ERR_VALUE = -5, ERR_FULL = -6 };

#define REGION_ID 1
#define MAX_INSTANCES 4
#define MAX_PLATE_CHARS 16

typedef struct {
    int width, height, size, format;
    unsigned char *image;
} tImageData;

typedef struct {
    char plate_number_ascii[128];
    uint16_t plate_number_unicode[128];
    char plate_country[128];
    uint16_t plate_state[128], plate_category[128], plate_formatted[128], extended_info[128];
    double character_read_confidence[128];
    int character_bounding_box[128];
    double plate_read_confidence, average_characters_height;
    int num_characters, num_rows, roi_id, plate_bounding_box[4], multiplate_rate;
    double ocr_proc_time, plate_country_confidence;
} tPlateData;

typedef struct {
    int vehicle_direction;
    double vehicle_speed;
    char vehicle_make[128], vehicle_model[128], vehicle_color[128], vehicle_class[128];
    double mmc_proc_time;
    int vehicle_access, dwell_time, fore_back_contrast, grammar_strict_match, roi_crossing;
} tAnalytics;

typedef struct {
    int analytic_type, analytics_quality, min_global_confidence, generate_vehicle_image;
} tInitMMC;

typedef struct {
    int id_ocr;
    int64_t time_stamp_frame, time_counter;
    tPlateData plate_info;
    tAnalytics analytic_info;
    tImageData source_image;
} tEventPlateData;

/* utils.c, shared with the reader: a frame of any format as RGB pixels (and grey ones when grey is
 * not NULL); a wand made from raw pixels ("RGB" or "I"), a wand turned clockwise by degrees, and the pixels
 * of a wand. */
unsigned char *decode_frame(int format, const unsigned char *src, int length, int *width, int *height,
                            unsigned char **grey);
MagickWand *wand_from(const unsigned char *pixels, int width, int height, const char *map);
void wand_rotate(MagickWand *wand, double degrees);
unsigned char *wand_pixels(MagickWand *wand, const char *map, int *width, int *height);

#endif
