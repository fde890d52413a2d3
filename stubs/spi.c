/* Stand-in for a Susie 00IN import plug-in, for Mono on Linux, where no Windows plug-in DLL loads:
   a shared object named *.spi that reads Windows bitmap files (BMP), with the exports that OzSpi
   calls. API, TYPES and REFUSE, given with -D, build it with other answers for the tests. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#ifndef API
#define API "00IN"
#endif
#ifndef TYPES
#define TYPES "*.bmp;*.dib"
#endif

/* Susie's error numbers. */
enum { UNKNOWN_FORMAT = 2, NO_MEMORY = 4, READ_ERROR = 6 };

#pragma pack(push, 1)
struct PictureInfo {
    int32_t left, top, width, height;
    int16_t x_density, y_density, colorDepth;
    void *hInfo;
};

/* The file header and the BITMAPINFOHEADER after it, as a BMP file holds them. */
struct Bmp {
    char magic[2];
    uint32_t file_size, reserved, bits_offset;
    uint32_t biSize;
    int32_t biWidth, biHeight;
    uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage;
    int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant;
};
#pragma pack(pop)

int GetPluginInfo(int infono, char *buf, int buflen)
{
    snprintf(buf, buflen, "%s", infono == 0 ? API : infono == 2 ? TYPES : "");
    return strlen(buf);
}

/* Opens the file and reads its headers; gives 0, or an error number with the file closed. */
static int open_bitmap(const char *file, int32_t offset, struct Bmp *bmp, FILE **f)
{
#ifdef REFUSE
    return UNKNOWN_FORMAT;
#endif
    if (!(*f = fopen(file, "rb")))
        return READ_ERROR;
    if (fseek(*f, offset, SEEK_SET) || fread(bmp, sizeof *bmp, 1, *f) != 1) {
        fclose(*f);
        return READ_ERROR;
    }
    if (memcmp(bmp->magic, "BM", 2) || bmp->biSize < 40) {
        fclose(*f);
        return UNKNOWN_FORMAT;
    }
    return 0;
}

int GetPictureInfo(const char *file, int32_t offset, uint32_t flag, struct PictureInfo *info)
{
    struct Bmp bmp;
    FILE *f;
    int error = open_bitmap(file, offset, &bmp, &f);
    if (error)
        return error;
    fclose(f);
    memset(info, 0, sizeof *info);
    info->width = bmp.biWidth;
    info->height = bmp.biHeight;
    info->colorDepth = bmp.biBitCount;
    return 0;
}

/* A handle is one block whose first word points at the data that follows it, as a moveable memory
   handle is reached on Windows; OzSpi frees the block with Marshal.FreeHGlobal. */
static void **new_handle(size_t size)
{
    void **block = calloc(1, sizeof(void *) + size);
    if (block)
        *block = block + 1;
    return block;
}

int GetPicture(const char *file, int32_t offset, uint32_t flag, void **hInfo, void **hBits,
               void *progress, int32_t data)
{
    struct Bmp bmp;
    FILE *f;
    int error = open_bitmap(file, offset, &bmp, &f);
    if (error)
        return error;
    uint32_t colors = bmp.biClrUsed ? bmp.biClrUsed : bmp.biBitCount <= 8 ? 1u << bmp.biBitCount : 0;
    if (colors > 256)
        colors = 256;
    size_t row = ((size_t)bmp.biWidth * bmp.biBitCount + 31) / 32 * 4;
    size_t bits_size = row * abs(bmp.biHeight);
    /* OzSpi reads a full 256-entry colour table after the header, whatever the depth. */
    void **info = new_handle(40 + 256 * 4), **bits = new_handle(bits_size);
    if (!info || !bits)
        error = NO_MEMORY;
    else if (fseek(f, offset + 14 + bmp.biSize, SEEK_SET)
             || fread((char *)*info + 40, 4, colors, f) != colors
             || fseek(f, offset + bmp.bits_offset, SEEK_SET) || fread(*bits, 1, bits_size, f) != bits_size)
        error = READ_ERROR;
    fclose(f);
    if (error) {
        free(info);
        free(bits);
        return error;
    }
    bmp.biSize = 40;
    memcpy(*info, &bmp.biSize, 40);
    *hInfo = info;
    *hBits = bits;
    return 0;
}
