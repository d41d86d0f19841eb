/* Stand-in for the product's native MJPEG video library (the DLL that 020 VideoMJPEGViewer declares), which is not in the
   repository. Only the functions the code calls (belnotec.VideoMJPEGViewer as 018's
   VideoMJPEGDecoder drives it): CreateViewer, DisposeViewer, ViewerOpen, ViewerClose and
   ViewerRenderMJPEGSampleDec1Flip, which decodes one JPEG picture with libjpeg-turbo (TurboJPEG
   API) into a 40-byte BITMAPINFOHEADER and 32 bpp BGRA pixels, both valid until the next call on
   the same viewer. With flip 0 the rows are bottom-up, as the header's positive height says;
   any other flip value turns the picture upside down (rows top-down). Data that is no JPEG gives
   size 0 and leaves width and height as they were; a picture libjpeg-turbo decodes with a warning (e.g. cut short) is
   passed on. There is no window here: ViewerOpen only makes the decoder ready. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <turbojpeg.h>

typedef struct {
    uint32_t biSize;
    int32_t biWidth, biHeight;
    uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage;
    int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

typedef struct {
    tjhandle decoder;
    BITMAPINFOHEADER header;
    uint8_t *pixels;
    size_t pixelsize;
} viewer;

void *CreateViewer(void)
{
    return calloc(1, sizeof(viewer));
}

void ViewerClose(viewer *v)
{
    if (v == NULL || v->decoder == NULL) return;
    tjDestroy(v->decoder);
    v->decoder = NULL;
}

void DisposeViewer(viewer *v)
{
    if (v == NULL) return;
    ViewerClose(v);
    free(v->pixels);
    free(v);
}

void ViewerOpen(viewer *v, int64_t windowhandle)
{
    if (v == NULL) return;
    ViewerClose(v);
    v->decoder = tjInitDecompress();
}

void ViewerRenderMJPEGSampleDec1Flip(viewer *v, const uint8_t *sampledata, int sampledatasize, int sampledataoffset,
                                     int64_t absolutetimestamp, int *width, int *height,
                                     int64_t *bitmapheader, int64_t *bitmapdata, int *bitmapsize, int flip)
{
    int w = 0, h = 0, subsampling = 0, colorspace = 0;
    size_t size;
    *bitmapheader = 0;
    *bitmapdata = 0;
    *bitmapsize = 0;
    if (v == NULL || v->decoder == NULL || sampledata == NULL || sampledatasize <= 0 || sampledataoffset < 0)
        return;
    if (tjDecompressHeader3(v->decoder, sampledata + sampledataoffset, (unsigned long)sampledatasize,
                            &w, &h, &subsampling, &colorspace) != 0 || w <= 0 || h <= 0)
        return;
    size = (size_t)w * h * 4;
    if (size > v->pixelsize) {
        uint8_t *pixels = realloc(v->pixels, size);
        if (pixels == NULL) return;
        v->pixels = pixels;
        v->pixelsize = size;
    }
    if (tjDecompress2(v->decoder, sampledata + sampledataoffset, (unsigned long)sampledatasize, v->pixels,
                      w, w * 4, h, TJPF_BGRA, flip == 0 ? TJFLAG_BOTTOMUP : 0) != 0 &&
        tjGetErrorCode(v->decoder) != TJERR_WARNING)
        return;
    memset(&v->header, 0, sizeof(v->header));
    v->header.biSize = sizeof(BITMAPINFOHEADER);
    v->header.biWidth = w;
    v->header.biHeight = h;
    v->header.biPlanes = 1;
    v->header.biBitCount = 32;
    v->header.biSizeImage = (uint32_t)size;
    *width = w;
    *height = h;
    *bitmapheader = (int64_t)(intptr_t)&v->header;
    *bitmapdata = (int64_t)(intptr_t)v->pixels;
    *bitmapsize = (int)size;
}
