/* Stand-in for the Windows DLL functions that src/ declares (user32 clipboard, gdi32 metafile,
 * kernel32 global memory), for Mono on Linux. Not Windows: one process-wide clipboard holding a
 * handle per format; a metafile handle holds the metafile's bytes. Handles are small numbers.
 * Arguments and results are 64 bits wide, so Declare lines with Long, Integer or IntPtr fit;
 * format ids are read from their low 32 bits. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_HANDLES 4096
#define MAX_FORMATS 64

static unsigned char *blobs[MAX_HANDLES];
static int64_t sizes[MAX_HANDLES];
static int64_t clip_format[MAX_FORMATS];
static int64_t clip_handle[MAX_FORMATS];
static int clip_count;
static int clip_open;

static int64_t new_handle(const unsigned char *bytes, int64_t size) {
    for (int64_t h = 1; h < MAX_HANDLES; h++) {
        if (!blobs[h]) {
            blobs[h] = malloc(size > 0 ? size : 1);
            if (size > 0) memcpy(blobs[h], bytes, size);
            sizes[h] = size;
            return h;
        }
    }
    return 0;
}

static int valid(int64_t h) { return h > 0 && h < MAX_HANDLES && blobs[h]; }

int64_t OpenClipboard(int64_t hwnd) { (void)hwnd; if (clip_open) return 0; clip_open = 1; return 1; }
int64_t CloseClipboard(void) { if (!clip_open) return 0; clip_open = 0; return 1; }

int64_t EmptyClipboard(void) {
    if (!clip_open) return 0;
    for (int i = 0; i < clip_count; i++) {
        int64_t h = clip_handle[i];
        if (valid(h)) { free(blobs[h]); blobs[h] = NULL; }
    }
    clip_count = 0;
    return 1;
}

int64_t SetClipboardData(int64_t format, int64_t handle) {
    uint32_t f = (uint32_t)format;
    if (!clip_open || clip_count >= MAX_FORMATS) return 0;
    for (int i = 0; i < clip_count; i++)
        if (clip_format[i] == f) { clip_handle[i] = handle; return handle; }
    clip_format[clip_count] = f;
    clip_handle[clip_count++] = handle;
    return handle;
}

int64_t IsClipboardFormatAvailable(int64_t format) {
    for (int i = 0; i < clip_count; i++) if (clip_format[i] == (uint32_t)format) return 1;
    return 0;
}

int64_t GetClipboardData(int64_t format) {
    if (!clip_open) return 0;
    for (int i = 0; i < clip_count; i++) if (clip_format[i] == (uint32_t)format) return clip_handle[i];
    return 0;
}

int64_t CountClipboardFormats(void) { return clip_count; }

int64_t EnumClipboardFormats(int64_t format) {
    if (!clip_open) return 0;
    if ((uint32_t)format == 0) return clip_count > 0 ? clip_format[0] : 0;
    for (int i = 0; i + 1 < clip_count; i++) if (clip_format[i] == (uint32_t)format) return clip_format[i + 1];
    return 0;
}

int64_t SetEnhMetaFileBits(int64_t size, const unsigned char *bytes) {
    if (size <= 0 || !bytes) return 0;
    return new_handle(bytes, size);
}

/* With a null buffer it gives the size; else it copies up to size bytes. */
int64_t GetEnhMetaFileBits(int64_t handle, int64_t size, unsigned char *buffer) {
    if (!valid(handle)) return 0;
    if (!buffer) return sizes[handle];
    int64_t n = size < sizes[handle] ? size : sizes[handle];
    memcpy(buffer, blobs[handle], n);
    return n;
}

/* Mono passes the file name of a Declare Auto line as UTF-8. */
int64_t CopyEnhMetaFile(int64_t handle, const char *file) {
    char path[4096];
    if (!valid(handle)) return 0;
    if (file) {
        strncpy(path, file, sizeof path - 1);
        path[sizeof path - 1] = 0;
        for (char *p = path; *p; p++) if (*p == '\\') *p = '/';
        FILE *f = fopen(path, "wb");
        if (!f) return 0;
        size_t written = fwrite(blobs[handle], 1, sizes[handle], f);
        fclose(f);
        if ((int64_t)written != sizes[handle]) return 0;
    }
    return new_handle(blobs[handle], sizes[handle]);
}

int64_t DeleteEnhMetaFile(int64_t handle) {
    for (int i = 0; i < clip_count; i++) if (clip_handle[i] == handle) return 0;
    if (!valid(handle)) return 0;
    free(blobs[handle]);
    blobs[handle] = NULL;
    return 1;
}

int64_t GlobalLock(int64_t handle) { return valid(handle) ? handle : 0; }
int64_t GlobalUnlock(int64_t handle) { (void)handle; return 0; }
