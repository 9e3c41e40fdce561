/* Stand-in for the image utilities of pelrarix_ocr.dll: not the real engine. The pixel work is
 * handed to ImageMagick's MagickWand. Each util returns 1 on success and 0 on failure. */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "pelrarix_ocr.h"

#define WATERMARK_FONT "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"

static pthread_once_t genesis_once = PTHREAD_ONCE_INIT;
static void genesis(void) { MagickWandGenesis(); }

MagickWand *wand_from(const unsigned char *pixels, int width, int height, const char *map)
{
    pthread_once(&genesis_once, genesis);
    MagickWand *wand = NewMagickWand();
    if (MagickConstituteImage(wand, width, height, map, CharPixel, pixels) == MagickFalse)
        wand = DestroyMagickWand(wand);
    return wand;
}

void wand_rotate(MagickWand *wand, double degrees)
{
    PixelWand *background = NewPixelWand();
    MagickRotateImage(wand, background, degrees);
    DestroyPixelWand(background);
}

unsigned char *wand_pixels(MagickWand *wand, const char *map, int *width, int *height)
{
    *width = (int)MagickGetImageWidth(wand);
    *height = (int)MagickGetImageHeight(wand);
    unsigned char *pixels = malloc((size_t)*width * *height * strlen(map));
    MagickExportImagePixels(wand, 0, 0, *width, *height, map, CharPixel, pixels);
    return pixels;
}

/* Offsets of the Y, U and V bytes of pixel (x, y) in the YUV formats. */
static void yuv_offsets(int format, int w, int h, int x, int y, int *iy, int *iu, int *iv)
{
    int plane = w * h, cell = (y / 2) * (w / 2) + x / 2, pair = (y * w + (x & ~1)) * 2;
    *iy = y * w + x;
    switch (format) {
    case IMAGE_UYVY: *iy = *iy * 2 + 1; *iu = pair; *iv = pair + 2; break;
    case IMAGE_YUY2: *iy = *iy * 2; *iu = pair + 1; *iv = pair + 3; break;
    case IMAGE_I420: *iu = plane + cell; *iv = plane + plane / 4 + cell; break;
    case IMAGE_NV12: *iu = plane + 2 * cell; *iv = *iu + 1; break;
    default: *iv = plane + 2 * cell; *iu = *iv + 1; break; /* NV21 */
    }
}

static unsigned char clamp(double v) { return v < 0 ? 0 : v > 255 ? 255 : (unsigned char)(v + 0.5); }

unsigned char *decode_frame(int format, const unsigned char *src, int length, int *width, int *height,
                            unsigned char **grey)
{
    unsigned char *rgb = NULL, *luma = NULL;
    if (!src) return NULL;
    if (format == IMAGE_JPEG || format == IMAGE_BMP24) {
        pthread_once(&genesis_once, genesis);
        MagickWand *wand = NewMagickWand();
        if (MagickReadImageBlob(wand, src, length) == MagickTrue) {
            rgb = wand_pixels(wand, "RGB", width, height);
            if (grey) luma = wand_pixels(wand, "I", width, height);
        }
        DestroyMagickWand(wand);
        if (grey) *grey = luma;
        return rgb;
    }
    int w = *width, h = *height;
    if (w <= 0 || h <= 0 || format < IMAGE_GRAY8 || format > IMAGE_NV21) return NULL;
    rgb = malloc((size_t)w * h * 3);
    luma = malloc((size_t)w * h);
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            unsigned char *p = rgb + (y * w + x) * 3;
            int i = y * w + x, iy, iu, iv;
            if (format == IMAGE_GRAY8) {
                p[0] = p[1] = p[2] = src[i];
            } else if (format == IMAGE_RGB) {
                memcpy(p, src + i * 3, 3);
            } else if (format == IMAGE_BAYER_RGGB) {
                const unsigned char *c = src + (y & ~1) * w + (x & ~1); /* the pixel's 2x2 cell */
                p[0] = c[0]; p[1] = (c[1] + c[w]) / 2; p[2] = c[w + 1];
            } else {
                yuv_offsets(format, w, h, x, y, &iy, &iu, &iv);
                double Y = src[iy], U = src[iu] - 128.0, V = src[iv] - 128.0;
                p[0] = clamp(Y + 1.402 * V); p[1] = clamp(Y - 0.344 * U - 0.714 * V); p[2] = clamp(Y + 1.772 * U);
                luma[i] = src[iy];
                continue;
            }
            luma[i] = clamp(0.299 * p[0] + 0.587 * p[1] + 0.114 * p[2]);
        }
    if (grey) *grey = luma; else free(luma);
    return rgb;
}

/* 1 when the inclusive rectangle (x0, y0, x1, y1) is well formed and lies in a width x height image. */
static int rect_inside(const int *r, int width, int height)
{
    return r[0] >= 0 && r[1] >= 0 && r[0] <= r[2] && r[1] <= r[3] && r[2] < width && r[3] < height;
}

/* The input decoded into a wand, or NULL. */
static MagickWand *load(int format, const unsigned char *src, int length, int width, int height)
{
    unsigned char *rgb = decode_frame(format, src, length, &width, &height, NULL);
    if (!rgb) return NULL;
    MagickWand *wand = wand_from(rgb, width, height, "RGB");
    free(rgb);
    return wand;
}

/* Scales to dest_width x dest_height when both are above 0, turns by code_rotation (0: 90, 1: 180,
 * 2: 270 degrees), writes a JPEG into dest and its size into dest_width and dest_height. */
static int compress(MagickWand *wand, int code_rotation, int quality, unsigned char *dest, int *dest_width,
                    int *dest_height)
{
    int ok = 0;
    size_t length;
    if (*dest_width > 0 && *dest_height > 0)
        MagickResizeImage(wand, *dest_width, *dest_height, LanczosFilter, 1.0);
    if (code_rotation >= 0 && code_rotation <= 2) wand_rotate(wand, 90.0 * (code_rotation + 1));
    MagickSetImageFormat(wand, "JPEG");
    MagickSetImageCompressionQuality(wand, quality);
    unsigned char *blob = MagickGetImageBlob(wand, &length);
    if (blob && dest) {
        memcpy(dest, blob, length);
        *dest_width = (int)MagickGetImageWidth(wand);
        *dest_height = (int)MagickGetImageHeight(wand);
        ok = 1;
    }
    MagickRelinquishMemory(blob);
    DestroyMagickWand(wand);
    return ok;
}

int utilCompressImage(int src_format, const unsigned char *input_image, int image_size, int width, int height,
                      int code_rotation, int quality, unsigned char *dest_image, int *dest_width, int *dest_height)
{
    if (quality < 0 || quality > 100) return 0;
    MagickWand *wand = load(src_format, input_image, image_size, width, height);
    return wand ? compress(wand, code_rotation, quality, dest_image, dest_width, dest_height) : 0;
}

int utilBlurPlate(int src_format, const unsigned char *input_image, int image_size, int width, int height,
                  int code_rotation, int quality, const int *region_rect, int blur_level, unsigned char *dest_image,
                  int *dest_width, int *dest_height)
{
    if (quality < 0 || quality > 100 || !region_rect) return 0;
    MagickWand *wand = load(src_format, input_image, image_size, width, height);
    if (!wand) return 0;
    const int *r = region_rect;
    if (!rect_inside(r, (int)MagickGetImageWidth(wand), (int)MagickGetImageHeight(wand))) {
        DestroyMagickWand(wand);
        return 0;
    }
    MagickWand *part = CloneMagickWand(wand);
    MagickCropImage(part, r[2] - r[0] + 1, r[3] - r[1] + 1, r[0], r[1]);
    MagickGaussianBlurImage(part, 0, blur_level > 0 ? blur_level : 0.5);
    MagickCompositeImage(wand, part, CopyCompositeOp, r[0], r[1]);
    DestroyMagickWand(part);
    return compress(wand, code_rotation, quality, dest_image, dest_width, dest_height);
}

int utilCompressImageWithWatermark(int src_format, const unsigned char *input_image, int image_size, int width,
                                   int height, int code_rotation, int quality, const char *str_text_overlay,
                                   int rgb_text_color, int rgb_background_color, int text_position, int font_size,
                                   unsigned char *dest_image, int *dest_width, int *dest_height)
{
    static const GravityType corners[] = { SouthWestGravity, SouthEastGravity, NorthWestGravity, NorthEastGravity };
    char color[16];
    if (quality < 0 || quality > 100 || !str_text_overlay || strlen(str_text_overlay) >= 32 || font_size < 10
        || font_size > 32 || text_position < 0 || text_position > 3)
        return 0;
    MagickWand *wand = load(src_format, input_image, image_size, width, height);
    if (!wand) return 0;
    DrawingWand *draw = NewDrawingWand();
    PixelWand *text = NewPixelWand(), *background = NewPixelWand();
    snprintf(color, sizeof color, "#%06X", rgb_text_color & 0xFFFFFF);
    PixelSetColor(text, color);
    DrawSetFillColor(draw, text);
    if (rgb_background_color != 0) {
        snprintf(color, sizeof color, "#%06X", rgb_background_color & 0xFFFFFF);
        PixelSetColor(background, color);
        DrawSetTextUnderColor(draw, background);
    }
    DrawSetFont(draw, WATERMARK_FONT);
    DrawSetFontSize(draw, font_size);
    DrawSetGravity(draw, corners[text_position]);
    MagickAnnotateImage(wand, draw, 4, 4, 0, str_text_overlay);
    DestroyPixelWand(text);
    DestroyPixelWand(background);
    DestroyDrawingWand(draw);
    return compress(wand, code_rotation, quality, dest_image, dest_width, dest_height);
}

int utilResizeImage(int src_format, const unsigned char *src_image, int src_length, int src_width, int src_height,
                    int *dst_format, unsigned char *dst_image, int dst_width, int dst_height, int *dst_length)
{
    int ok = 0, w, h;
    size_t length = 0;
    unsigned char *out = NULL;
    MagickWand *wand = dst_image ? load(src_format, src_image, src_length, src_width, src_height) : NULL;
    if (!wand) return 0;
    w = dst_width > 0 ? dst_width : (int)MagickGetImageWidth(wand);
    h = dst_height > 0 ? dst_height : (int)MagickGetImageHeight(wand);
    MagickResizeImage(wand, w, h, LanczosFilter, 1.0);
    if (*dst_format == IMAGE_GRAY8 || *dst_format == IMAGE_RGB) {
        const char *map = *dst_format == IMAGE_GRAY8 ? "I" : "RGB";
        out = wand_pixels(wand, map, &w, &h);
        length = (size_t)w * h * strlen(map);
        memcpy(dst_image, out, length);
        free(out);
        ok = 1;
    } else if (*dst_format == IMAGE_BMP24 || *dst_format == IMAGE_JPEG) {
        MagickSetImageType(wand, TrueColorType);
        MagickSetImageFormat(wand, *dst_format == IMAGE_JPEG ? "JPEG" : "BMP3");
        out = MagickGetImageBlob(wand, &length);
        if (out) memcpy(dst_image, out, length);
        ok = out != NULL;
        MagickRelinquishMemory(out);
    }
    if (ok) *dst_length = (int)length;
    DestroyMagickWand(wand);
    return ok;
}

int utilGetImageRegionRGB(const tImageData *src_image, const int *region_rect, tImageData *region_image)
{
    const int *r = region_rect;
    if (!src_image || !r || !region_image || !src_image->image || !region_image->image
        || src_image->format != IMAGE_RGB || !rect_inside(r, src_image->width, src_image->height))
        return 0;
    int w = r[2] - r[0] + 1, h = r[3] - r[1] + 1;
    for (int y = 0; y < h; y++)
        memcpy(region_image->image + y * w * 3, src_image->image + ((r[1] + y) * src_image->width + r[0]) * 3, w * 3);
    region_image->width = w;
    region_image->height = h;
    region_image->size = w * h * 3;
    region_image->format = IMAGE_RGB;
    return 1;
}
