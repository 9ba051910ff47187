/* Stand-in for FutronicInterop.dll, the Futronic fingerprint reader's native library (a device).
 * A reader is a folder $BIOMETRIZE_DEVICES/futronic/<name>/; a finger on it is the BMP file in it.
 * ScanThread blocks until a finger is there, then writes its image to temp.bmp in the current
 * directory; StopThread ends the wait without an image. */
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

static volatile int stop_requested;
static char reader[4096];

static int find_reader(void)
{
    const char *root = getenv("BIOMETRIZE_DEVICES");
    char path[4096];
    DIR *dir;
    struct dirent *entry;
    if (!root) return -1;
    snprintf(path, sizeof path, "%s/futronic", root);
    dir = opendir(path);
    if (!dir) return -1;
    reader[0] = 0;
    while ((entry = readdir(dir)) != NULL)
        if (entry->d_name[0] != '.' && entry->d_type == DT_DIR) {
            snprintf(reader, sizeof reader, "%s/%s", path, entry->d_name);
            break;
        }
    closedir(dir);
    return reader[0] ? 0 : -1;
}

/* Copies the first file of the reader's folder to temp.bmp; 0 when there was one. */
static int take_image(void)
{
    DIR *dir = opendir(reader);
    struct dirent *entry;
    char path[8192], buffer[65536];
    FILE *in = NULL, *out;
    size_t n;
    if (!dir) return -1;
    while (!in && (entry = readdir(dir)) != NULL)
        if (entry->d_type == DT_REG) {
            snprintf(path, sizeof path, "%s/%s", reader, entry->d_name);
            in = fopen(path, "rb");
        }
    closedir(dir);
    if (!in) return -1;
    out = fopen("temp.bmp.part", "wb");
    if (!out) { fclose(in); return -1; }
    while ((n = fread(buffer, 1, sizeof buffer, in)) > 0) fwrite(buffer, 1, n, out);
    fclose(in);
    fclose(out);
    return rename("temp.bmp.part", "temp.bmp");
}

int fnFutronicInteropConnect(void) { return find_reader(); }

int fnFutronicInteropDisConnect(void) { reader[0] = 0; return 0; }

int StopThread(void) { stop_requested = 1; return 0; }

void ScanThread(void)
{
    stop_requested = 0;
    while (!stop_requested && reader[0]) {
        if (take_image() == 0) return;
        usleep(100000);
    }
}
