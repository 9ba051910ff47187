/* Stand-in for the native NBiometricTools module of the Neurotec Tools wrapper (005), built by gcc
 * as libNBiometricTools.so. Images come from the managed NGrayscaleImage stand-in as a block of
 * width, height, stride, resolution and 8-bit pixels. The quality (NFIQ, 1 best to 5 poorest) is
 * computed from the image's contrast and ridge clarity, the pattern class from its orientation
 * field: ridges running every way make a whorl, otherwise their dominant slope tells an arch, a
 * tented arch or a left or right slant loop. */
#include <math.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef struct { int32_t width, height, stride, resolution; unsigned char pixels[]; } Image;
typedef struct { int32_t magic; } Classifier;

enum { ERR_ARGUMENT_NULL = -2, ERR_OUT_OF_MEMORY = -3, ERR_ARGUMENT = -4 };
enum { UNKNOWN = 0, PLAIN_ARCH = 1, TENTED_ARCH = 2, LEFT_SLANT_LOOP = 3, RIGHT_SLANT_LOOP = 4, WHORL = 5 };

static const char module_name[] = "NBiometricTools";
static const char classifier_type[] = "NFClassifier";
static const char nfiq_type[] = "Nfiq";

int NBiometricToolsModuleOf(const void **value) { *value = module_name; return 0; }
int NFClassifierTypeOf(const void **value) { *value = classifier_type; return 0; }
int NfiqTypeOf(const void **value) { *value = nfiq_type; return 0; }

int NBiometricToolsGetInfo(void *info)
{
    int32_t *version = info;
    char *text = (char *)info + 16;
    if (!info) return ERR_ARGUMENT_NULL;
    version[0] = 4; version[1] = 1; version[2] = 0; version[3] = 0;
    memset(text, 0, 4 * 128);
    strcpy(text, "NBiometricTools (stand-in)");
    strcpy(text + 128, "Biometric Tools");
    strcpy(text + 256, "Stand-in");
    strcpy(text + 384, "No rights reserved");
    return 0;
}

int NfcCreate(Classifier **classifier)
{
    *classifier = malloc(sizeof **classifier);
    if (!*classifier) return ERR_OUT_OF_MEMORY;
    (*classifier)->magic = 0x4e464300;
    return 0;
}

static int pixel(const Image *im, int x, int y) { return im->pixels[y * im->stride + x]; }

static int valid(const Image *im) { return im && im->width > 2 && im->height > 2; }

int NfiqCompute(const Image *im, int32_t *quality)
{
    double sum = 0, sum2 = 0, clarity = 0, n, spread;
    int x, y;
    if (!im || !quality) return ERR_ARGUMENT_NULL;
    if (!valid(im)) return ERR_ARGUMENT;
    for (y = 1; y < im->height - 1; y++)
        for (x = 1; x < im->width - 1; x++) {
            int v = pixel(im, x, y);
            sum += v; sum2 += (double)v * v;
            clarity += abs(pixel(im, x + 1, y) - pixel(im, x - 1, y)) + abs(pixel(im, x, y + 1) - pixel(im, x, y - 1));
        }
    n = (double)(im->width - 2) * (im->height - 2);
    spread = sqrt(sum2 / n - (sum / n) * (sum / n));
    clarity /= n;
    *quality = spread > 50 && clarity > 40 ? 1 : spread > 30 && clarity > 25 ? 2 : spread > 20 && clarity > 15 ? 3 : spread > 10 && clarity > 5 ? 4 : 5;
    return 0;
}

int NfcClassify(const Classifier *classifier, const Image *im, int32_t *pattern_class, double *confidence)
{
    double gxx = 0, gyy = 0, gxy = 0, vx = 0, vy = 0, blocks = 0, strength, angle;
    int bx, by, x, y;
    const int size = 16;
    if (!classifier || !im || !pattern_class || !confidence) return ERR_ARGUMENT_NULL;
    if (!valid(im)) return ERR_ARGUMENT;
    for (by = 1; by + size < im->height - 1; by += size)
        for (bx = 1; bx + size < im->width - 1; bx += size) {
            double bxx = 0, byy = 0, bxy = 0, norm;
            for (y = by; y < by + size; y++)
                for (x = bx; x < bx + size; x++) {
                    double gx = pixel(im, x + 1, y) - pixel(im, x - 1, y), gy = pixel(im, x, y + 1) - pixel(im, x, y - 1);
                    bxx += gx * gx; byy += gy * gy; bxy += gx * gy;
                }
            norm = sqrt((bxx - byy) * (bxx - byy) + 4 * bxy * bxy);
            if (norm > 0) { vx += (bxx - byy) / norm; vy += 2 * bxy / norm; blocks++; }
            gxx += bxx; gyy += byy; gxy += bxy;
        }
    if (blocks == 0) { *pattern_class = UNKNOWN; *confidence = 0; return 0; }
    strength = sqrt(vx * vx + vy * vy) / blocks;
    /* The gradients' dominant direction, turned a quarter, is the ridges'; degrees, 0 horizontal,
     * positive rising to the right (the image's y grows downwards). */
    angle = 0.5 * atan2(2 * gxy, gxx - gyy) * 180 / M_PI + 90;
    if (angle > 90) angle -= 180;
    angle = -angle;
    *confidence = strength * 100;
    if (strength < 0.3) *pattern_class = WHORL;
    else if (fabs(angle) < 20) *pattern_class = PLAIN_ARCH;
    else if (fabs(angle) > 70) *pattern_class = TENTED_ARCH;
    else *pattern_class = angle > 0 ? RIGHT_SLANT_LOOP : LEFT_SLANT_LOOP;
    return 0;
}
