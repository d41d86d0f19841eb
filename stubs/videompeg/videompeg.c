/* Stand-in for the product's native MPEG video library (the DLL that 020 VideoMPEGViewer declares), which is not in the
   repository. Only the functions the code calls:
     CreateViewer, DisposeViewer, ViewerOpen, ViewerClose, ViewerRenderMPEGVideoSampleDec
       (belnotec.VideoMPEGViewer as 018's VideoMPEGDecoder drives it): decodes MJPEG (1), MPEG-4
       part 2 (2), H.264 (3), H.265 (4) and AV1 (5) access units on the CPU with FFmpeg's
       libavcodec and turns each picture into a 40-byte BITMAPINFOHEADER and bottom-up 32 bpp BGRA
       pixels, scaled with libswscale to the size ViewerOpen reported; both stay valid until the
       next call on the same viewer; an access unit that gives no picture leaves the size 0. The GPU choice the caller encodes in the media type is not
       used: every picture is decoded on the CPU.
     CheckIntelCaps, CheckCudaCaps, CheckAmfCaps, ShareAmfCaps, FreeAmfCaps (GPUUnitManager): this
       library decodes on the CPU only, so it reports no GPU device of any kind and shares nothing.
     SetDecodeStrictMode (GPUUnitManager): mode 0 passes pictures the decoder had to conceal errors
       in; any other mode drops them, so a damaged access unit gives no picture.
     ParseSizeMPEG4 (005's BaseRTSPParser, MP4V-ES config= of the SDP): width and height from the
       MPEG-4 part 2 video object layer header (ISO/IEC 14496-2 6.2.3), read with a small bit
       reader; 0 x 0 when the config holds no rectangular VOL. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <libavcodec/avcodec.h>
#include <libavutil/imgutils.h>
#include <libavutil/pixdesc.h>
#include <libswscale/swscale.h>

typedef struct {
    uint32_t biSize;
    int32_t biWidth, biHeight;
    uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage;
    int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

typedef struct {
    AVCodecContext *context;
    AVPacket *packet;
    AVFrame *frame;
    struct SwsContext *scaler;
    int width, height;          /* output size reported by ViewerOpen; 0 = the picture's own */
    BITMAPINFOHEADER header;
    uint8_t *pixels;
    size_t pixelsize;
} viewer;

static volatile int strictmode;

void *CreateViewer(void)
{
    return calloc(1, sizeof(viewer));
}

void ViewerClose(viewer *v)
{
    if (v == NULL) return;
    avcodec_free_context(&v->context);
    av_packet_free(&v->packet);
    av_frame_free(&v->frame);
    sws_freeContext(v->scaler);
    v->scaler = NULL;
    v->width = v->height = 0;
}

void DisposeViewer(viewer *v)
{
    if (v == NULL) return;
    ViewerClose(v);
    free(v->pixels);
    free(v);
}

/* mediatype: the 152-byte media type of CommonShared.CreateLongMediaTypeData (or none); its
   BITMAPINFOHEADER starts at 112, width at 116, height at 120. */
int ViewerOpen(viewer *v, int renderer, int mediatypeid, int colorspace,
               const uint8_t *mediatype, int mediatypesize, int *nativewidth, int *nativeheight)
{
    const AVCodec *codec = NULL;
    int32_t width = 0, height = 0;
    if (v == NULL) return -1;
    ViewerClose(v);
    switch (mediatypeid) {
    case 1: codec = avcodec_find_decoder(AV_CODEC_ID_MJPEG); break;
    case 2: codec = avcodec_find_decoder(AV_CODEC_ID_MPEG4); break;
    case 3: codec = avcodec_find_decoder(AV_CODEC_ID_H264); break;
    case 4: codec = avcodec_find_decoder(AV_CODEC_ID_HEVC); break;
    case 5:
        codec = avcodec_find_decoder_by_name("libdav1d");
        if (codec == NULL) codec = avcodec_find_decoder(AV_CODEC_ID_AV1);
        break;
    }
    if (codec == NULL) return -1;
    if (mediatype != NULL && mediatypesize >= 124) {
        memcpy(&width, mediatype + 116, 4);
        memcpy(&height, mediatype + 120, 4);
        if (height < 0) height = -height;
        if (width < 0) width = 0;
    }
    v->context = avcodec_alloc_context3(codec);
    v->packet = av_packet_alloc();
    v->frame = av_frame_alloc();
    if (v->context == NULL || v->packet == NULL || v->frame == NULL) { ViewerClose(v); return -1; }
    /* one picture out for each access unit in: no frame-threading delay */
    v->context->thread_type = FF_THREAD_SLICE;
    if (mediatypeid == 1 || mediatypeid == 5) v->context->flags |= AV_CODEC_FLAG_LOW_DELAY;
    if (avcodec_open2(v->context, codec, NULL) < 0) { ViewerClose(v); return -1; }
    v->width = width;
    v->height = height;
    if (nativewidth != NULL) *nativewidth = width;
    if (nativeheight != NULL) *nativeheight = height;
    return 0;
}

/* BGRA, bottom-up (the source is read from its last row up), at the viewer's output size */
static int convert(viewer *v, AVFrame *f)
{
    const AVPixFmtDescriptor *desc = av_pix_fmt_desc_get(f->format);
    const uint8_t *source[4] = { NULL };
    int sourcestride[4] = { 0 };
    uint8_t *target[4] = { NULL };
    int targetstride[4] = { 0 };
    int width = v->width > 0 ? v->width : f->width;
    int height = v->height > 0 ? v->height : f->height;
    size_t size = (size_t)width * height * 4;
    int i, planes;
    if (desc == NULL || width <= 0 || height <= 0 || f->width <= 0 || f->height <= 0) return 0;
    v->scaler = sws_getCachedContext(v->scaler, f->width, f->height, f->format,
                                     width, height, AV_PIX_FMT_BGRA, SWS_BILINEAR, NULL, NULL, NULL);
    if (v->scaler == NULL) return 0;
    if (size > v->pixelsize) {
        uint8_t *pixels = realloc(v->pixels, size);
        if (pixels == NULL) return 0;
        v->pixels = pixels;
        v->pixelsize = size;
    }
    planes = av_pix_fmt_count_planes(f->format);
    for (i = 0; i < planes && i < 4; i++) {
        int rows = (i == 1 || i == 2) ? AV_CEIL_RSHIFT(f->height, desc->log2_chroma_h) : f->height;
        source[i] = f->data[i] + (ptrdiff_t)f->linesize[i] * (rows - 1);
        sourcestride[i] = -f->linesize[i];
    }
    target[0] = v->pixels;
    targetstride[0] = width * 4;
    if (sws_scale(v->scaler, source, sourcestride, 0, f->height, target, targetstride) != height) return 0;
    memset(&v->header, 0, sizeof(v->header));
    v->header.biSize = sizeof(BITMAPINFOHEADER);
    v->header.biWidth = width;
    v->header.biHeight = height;
    v->header.biPlanes = 1;
    v->header.biBitCount = 32;
    v->header.biSizeImage = (uint32_t)size;
    return (int)size;
}

int ViewerRenderMPEGVideoSampleDec(viewer *v, int keyframe, const uint8_t *sampledata, int sampledatasize,
                                   int sampledataoffset, int64_t absolutetimestamp,
                                   int64_t *bitmapheader, int64_t *bitmapdata, int *bitmapsize)
{
    int ret, size = 0;
    if (bitmapheader != NULL) *bitmapheader = 0;
    if (bitmapdata != NULL) *bitmapdata = 0;
    if (bitmapsize != NULL) *bitmapsize = 0;
    if (v == NULL || v->context == NULL || sampledata == NULL || sampledatasize <= 0 || sampledataoffset < 0)
        return -1;
    if (av_new_packet(v->packet, sampledatasize) < 0) return -1;
    memcpy(v->packet->data, sampledata + sampledataoffset, sampledatasize);
    v->packet->pts = absolutetimestamp;
    if (keyframe) v->packet->flags |= AV_PKT_FLAG_KEY;
    ret = avcodec_send_packet(v->context, v->packet);
    av_packet_unref(v->packet);
    if (ret < 0 && ret != AVERROR(EAGAIN)) return -1;
    while (avcodec_receive_frame(v->context, v->frame) >= 0) {
        int damaged = v->frame->decode_error_flags != 0 || (v->frame->flags & AV_FRAME_FLAG_CORRUPT);
        if (!(damaged && strictmode != 0)) size = convert(v, v->frame);
        av_frame_unref(v->frame);
    }
    if (size == 0) return 0;
    if (bitmapheader != NULL) *bitmapheader = (int64_t)(intptr_t)&v->header;
    if (bitmapdata != NULL) *bitmapdata = (int64_t)(intptr_t)v->pixels;
    if (bitmapsize != NULL) *bitmapsize = size;
    return 0;
}

/* GPU capability checks: devicecount records would be written to data; there are none */
void CheckIntelCaps(uint8_t *data, int *devicecount) { if (devicecount != NULL) *devicecount = 0; }
void CheckCudaCaps(uint8_t *data, int *devicecount) { if (devicecount != NULL) *devicecount = 0; }
void CheckAmfCaps(uint8_t *data, int *devicecount) { if (devicecount != NULL) *devicecount = 0; }
void ShareAmfCaps(const uint8_t *data, int devicecount) { }
void FreeAmfCaps(void) { }

void SetDecodeStrictMode(int mode) { strictmode = mode; }

/* MPEG-4 part 2 VOL header: width and height of a rectangular layer */
typedef struct { const uint8_t *data; int size, bit; } bitreader;

static unsigned readbits(bitreader *b, int count)
{
    unsigned value = 0;
    while (count-- > 0) {
        int bit = 0;
        if (b->bit < b->size * 8) bit = (b->data[b->bit >> 3] >> (7 - (b->bit & 7))) & 1;
        value = (value << 1) | bit;
        b->bit++;
    }
    return value;
}

void ParseSizeMPEG4(const uint8_t *configdata, int configsize, int *width, int *height)
{
    *width = 0;
    *height = 0;
    for (int i = 0; i + 4 <= configsize; i++) {
        /* video_object_layer_start_code 00 00 01 20..2F */
        if (configdata[i] != 0 || configdata[i + 1] != 0 || configdata[i + 2] != 1 || (configdata[i + 3] & 0xF0) != 0x20)
            continue;
        bitreader b = { configdata + i + 4, configsize - i - 4, 0 };
        int verid = 1;
        readbits(&b, 1);                            /* random_accessible_vol */
        readbits(&b, 8);                            /* video_object_type_indication */
        if (readbits(&b, 1)) {                      /* is_object_layer_identifier */
            verid = readbits(&b, 4);
            readbits(&b, 3);                        /* video_object_layer_priority */
        }
        if (readbits(&b, 4) == 15) readbits(&b, 16);    /* aspect_ratio_info, extended PAR */
        if (readbits(&b, 1)) {                      /* vol_control_parameters */
            readbits(&b, 3);                        /* chroma_format, low_delay */
            if (readbits(&b, 1)) readbits(&b, 79);  /* vbv_parameters with their markers */
        }
        int shape = readbits(&b, 2);
        if (shape == 3 && verid != 1) readbits(&b, 4);
        readbits(&b, 1);                            /* marker */
        unsigned resolution = readbits(&b, 16);     /* vop_time_increment_resolution */
        readbits(&b, 1);                            /* marker */
        if (readbits(&b, 1)) {                      /* fixed_vop_rate */
            int bits = 1;
            while (resolution > 1 && (1u << bits) < resolution) bits++;
            readbits(&b, bits);                     /* fixed_vop_time_increment */
        }
        if (shape != 0) return;                     /* only a rectangular layer has a size */
        readbits(&b, 1);
        int w = readbits(&b, 13);
        readbits(&b, 1);
        int h = readbits(&b, 13);
        if (b.bit > b.size * 8) return;
        *width = w;
        *height = h;
        return;
    }
}
