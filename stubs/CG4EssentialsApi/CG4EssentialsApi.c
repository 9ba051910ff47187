/* Stand-in for CG4EssentialsApi.dll, the four-finger scanner's native library (a device). A
 * scanner is a folder $BIOMETRIZE_DEVICES/cg4/<model>-<serial>/ (model CS500e, CS500i, CS1000e,
 * CSD450, ...; another name counts as a CS500e). A capture waits for the image of the mode set --
 * right.pgm, left.pgm or thumbs.pgm, 8-bit binary PGM files -- and delivers it, raw, through the
 * registered result-image callback. Only the functions and structures that 022 uses through 011's
 * binding are here. */
#include <dirent.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define MAX_DEVICES 10
#define OK 0
#define ERR_INVALID_PARAM (-1)
#define ERR_NO_DEVICE (-603)
#define ERR_NOT_INITIALIZED (-606)
#define ERR_IS_INITIALIZED (-607)
#define ERR_IS_CAPTURING (-615)
#define ERR_HANDLE_INVALID (-618)

enum { FLAT_RIGHT_FINGERS = 2, FLAT_LEFT_FINGERS = 3, FLAT_TWO_THUMBS = 4 };

typedef struct { int MaxFrameNumber, SlideDetectionStatus, SlidingPixelCounter; float SlidingPercentageThreshold;
                 int SlidingSADMeanThreshlod, RollBackThreshold, CheckSensorThreshold; } CgRollParameters;
typedef struct { int nDevConnected; int counts[12]; int scannerType[MAX_DEVICES]; } CG4MScannerExist;
typedef struct { int nResolution; char szMaker[128], szModel[128], szInterfaceType[128], szSerial[128], szVer[128],
                 szManDate[128], szServDate[128]; } CG4PropertyInfo;
typedef struct { unsigned char *Buffer; unsigned int Width, Height; double ResolutionX, ResolutionY, FrameTime; int Pitch;
                 unsigned char BitsPerPixel; int Format; int IsFinal; } ImageData;
typedef void (*ResultImageCallback)(void *context, int imageStatus, ImageData image, int imageType, int detectedObjects);

static struct { const char *name; int type; } models[] = {
    {"CS500i", 501}, {"CS500e", 502}, {"CS1000e", 503}, {"CSD450", 401}, {"CSD450k", 402}, {"CSD330", 302},
    {"CSD200", 303}, {"CSD100", 304}, {"CS500p", 601}, {"CS1000p", 602}};

typedef struct {
    char folder[4096], model[32], serial[128];
    int initialized, capturing, imageType, objects;
    volatile int abort;
    ResultImageCallback callback;
    void *context;
    pthread_t thread;
} Device;

static Device devices[MAX_DEVICES];
static int device_count;

static void scan(void)
{
    const char *root = getenv("BIOMETRIZE_DEVICES");
    char path[4096];
    struct dirent **names;
    int n, i;
    device_count = 0;
    if (!root) return;
    snprintf(path, sizeof path, "%s/cg4", root);
    n = scandir(path, &names, NULL, alphasort);
    for (i = 0; i < n; i++) {
        if (names[i]->d_name[0] != '.' && names[i]->d_type == DT_DIR && device_count < MAX_DEVICES) {
            Device *d = &devices[device_count++];
            const char *dash = strchr(names[i]->d_name, '-');
            size_t len = dash ? (size_t)(dash - names[i]->d_name) : strlen(names[i]->d_name);
            char folder[4096];
            snprintf(folder, sizeof folder, "%s/%s", path, names[i]->d_name);
            if (strcmp(d->folder, folder) != 0) {
                memset(d, 0, sizeof *d);
                strcpy(d->folder, folder);
            }
            snprintf(d->model, sizeof d->model, "%.*s", (int)(len < 31 ? len : 31), names[i]->d_name);
            snprintf(d->serial, sizeof d->serial, "%.127s", dash ? dash + 1 : names[i]->d_name);
        }
        free(names[i]);
    }
    if (n >= 0) free(names);
}

static int model_type(const char *model)
{
    size_t i;
    for (i = 0; i < sizeof models / sizeof models[0]; i++)
        if (strcmp(models[i].name, model) == 0) return models[i].type;
    return 502;
}

int CG4_M_Main_GetConnectedScanner(CG4MScannerExist *exist)
{
    int i;
    scan();
    memset(exist, 0, sizeof *exist);
    exist->nDevConnected = device_count;
    for (i = 0; i < MAX_DEVICES; i++) exist->scannerType[i] = i < device_count ? model_type(devices[i].model) : -1;
    return OK;
}

static Device *device(int handle)
{
    return handle >= 0 && handle < device_count ? &devices[handle] : NULL;
}

int CG4_M_Main_Initialize(int deviceIndex, int *handle)
{
    Device *d;
    if (device_count == 0) scan();
    d = device(deviceIndex);
    if (!d) return ERR_NO_DEVICE;
    *handle = deviceIndex;
    if (d->initialized) return ERR_IS_INITIALIZED;
    d->initialized = 1;
    return OK;
}

int CG4_M_Capture_Abort(int handle)
{
    Device *d = device(handle);
    if (!d) return ERR_HANDLE_INVALID;
    if (d->capturing) {
        d->abort = 1;
        pthread_join(d->thread, NULL);
        d->capturing = 0;
    }
    return OK;
}

int CG4_M_Main_DeInitialize(int handle)
{
    Device *d = device(handle);
    if (!d) return ERR_HANDLE_INVALID;
    if (!d->initialized) return ERR_NOT_INITIALIZED;
    CG4_M_Capture_Abort(handle);
    d->initialized = 0;
    d->callback = NULL;
    return OK;
}

int CG4_M_Main_GetDeviceInfo(int handle, CG4PropertyInfo *info)
{
    Device *d = device(handle);
    memset(info, 0, sizeof *info);
    if (!d) return ERR_HANDLE_INVALID;
    info->nResolution = 500;
    snprintf(info->szMaker, 128, "Stand-in");
    snprintf(info->szModel, 128, "Scanner %s", d->model);
    snprintf(info->szInterfaceType, 128, "USB");
    snprintf(info->szSerial, 128, "%s", d->serial);
    return OK;
}

int CG4_M_Capture_SetMode(int handle, int imageType, int imageResolution, int autoCapture, int autoContrast,
                          int *resultWidth, int *resultHeight, int *baseResolutionX, int *baseResolutionY)
{
    Device *d = device(handle);
    if (!d) return ERR_HANDLE_INVALID;
    if (!d->initialized) return ERR_NOT_INITIALIZED;
    if (imageType != FLAT_RIGHT_FINGERS && imageType != FLAT_LEFT_FINGERS && imageType != FLAT_TWO_THUMBS) return ERR_INVALID_PARAM;
    d->imageType = imageType;
    return OK;
}

int CG4_M_Capture_SetRollParameters(int handle, CgRollParameters parameters)
{
    return device(handle) ? OK : ERR_HANDLE_INVALID;
}

int CG4_M_Capture_RegisterCallbackResultImage(int handle, ResultImageCallback callback, void *context)
{
    Device *d = device(handle);
    if (!d) return ERR_HANDLE_INVALID;
    d->callback = callback;
    d->context = context;
    return OK;
}

/* Reads an 8-bit binary PGM; NULL when the file is missing or not one. */
static unsigned char *read_pgm(const char *file, unsigned int *width, unsigned int *height)
{
    FILE *f = fopen(file, "rb");
    unsigned char *pixels;
    int max, c;
    if (!f) return NULL;
    if (fgetc(f) != 'P' || fgetc(f) != '5') { fclose(f); return NULL; }
    while ((c = fgetc(f)) == '#' || c == ' ' || c == '\n' || c == '\r' || c == '\t')
        if (c == '#') while ((c = fgetc(f)) != '\n' && c != EOF);
    ungetc(c, f);
    if (fscanf(f, "%u %u %d", width, height, &max) != 3 || max > 255) { fclose(f); return NULL; }
    fgetc(f);
    pixels = malloc((size_t)*width * *height);
    if (fread(pixels, 1, (size_t)*width * *height, f) != (size_t)*width * *height) { free(pixels); pixels = NULL; }
    fclose(f);
    return pixels;
}

static void *capture(void *arg)
{
    Device *d = arg;
    const char *name = d->imageType == FLAT_RIGHT_FINGERS ? "right.pgm" : d->imageType == FLAT_LEFT_FINGERS ? "left.pgm" : "thumbs.pgm";
    char file[8192];
    snprintf(file, sizeof file, "%s/%s", d->folder, name);
    while (!d->abort) {
        ImageData image;
        unsigned char *pixels;
        memset(&image, 0, sizeof image);
        pixels = read_pgm(file, &image.Width, &image.Height);
        if (pixels) {
            image.Buffer = pixels;
            image.ResolutionX = image.ResolutionY = 500;
            image.Pitch = (int)image.Width;
            image.BitsPerPixel = 8;
            image.IsFinal = 1;
            if (d->callback) d->callback(d->context, 0, image, d->imageType, d->objects);
            free(pixels);
            break;
        }
        usleep(100000);
    }
    return NULL;
}

int CG4_M_Capture_Start(int handle, int numberOfObjects, int autoAcquireResultImage)
{
    Device *d = device(handle);
    if (!d) return ERR_HANDLE_INVALID;
    if (!d->initialized) return ERR_NOT_INITIALIZED;
    if (d->capturing) {
        d->abort = 1;
        pthread_join(d->thread, NULL);
    }
    d->abort = 0;
    d->objects = numberOfObjects;
    d->capturing = 1;
    pthread_create(&d->thread, NULL, capture, d);
    return OK;
}

int CG4_Controls_SetLEDs(int ledType, int ledValue) { return OK; }

int CG4_Controls_Beeper(int beepMode) { return OK; }
