/*
 * Stand-in for calneRelCodecLibrary.dll, the maker's native FFmpeg wrapper, which is not to be had
 * here. It holds the entry points that zaldeTix calls, with the meaning its callers give them, over
 * Debian's libavformat, libavcodec, libswresample, libswscale and libavutil. Structure layouts follow
 * the declarations in src/calneRelCodecLibrary.vb.
 */
#include <string.h>
#include <libavformat/avformat.h>
#include <libavcodec/avcodec.h>
#include <libavutil/opt.h>
#include <libavutil/pixdesc.h>
#include <libswresample/swresample.h>
#include <libswscale/swscale.h>

typedef struct {
    int32_t StreamIndex;
    uint8_t *Buffer;
    int32_t Length, Flags;
    int64_t PTS, DTS, Duration;
    void *NativePtr;
} FFPacket;

typedef struct {
    uint32_t StreamIndex;
    uint8_t *Data[8];
    int32_t Stride[8];
    int32_t Flags;
    int64_t PTS, DTS, Duration;
    int32_t Width, Height, Format;
    AVRational AspectRatio;
    int32_t NumSamples, Interlaced, TopFieldFirst, Channels, SampleRate, SampleFormat;
    void *NativePtr;
} FFFrame;

typedef struct {
    int32_t Index;
    AVRational TimeBase, FrameRate, AspectRatio;
    int64_t Duration;
} FFStreamInfo;

typedef struct {
    const char *FormatName;
    int64_t Duration, StartTime;
    FFStreamInfo VideoStream, AudioStream;
} FFInputInfo;

/* One muxer, one demuxer and one codec per stream type (0 video, 1 audio). */
typedef struct {
    AVFormatContext *oc, *ic;
    int header_written;
    AVCodecContext *cc[2];
    enum AVSampleFormat in_fmt;   /* sample format the audio encoder is handed */
    SwrContext *swr;
    struct SwsContext *enc_sws, *sws;
    AVPacket *pkt[2], *rpkt;
} FFInstance;

void *FF_CreateInstance(void)
{
    av_log_set_level(AV_LOG_ERROR);
    FFInstance *i = av_mallocz(sizeof(FFInstance));
    if (!i) return NULL;
    i->pkt[0] = av_packet_alloc();
    i->pkt[1] = av_packet_alloc();
    i->rpkt = av_packet_alloc();
    return i;
}

static void free_io(AVFormatContext *s)
{
    if (s->flags & AVFMT_FLAG_CUSTOM_IO) {
        if (s->pb) av_freep(&s->pb->buffer);
        avio_context_free(&s->pb);
    } else if (s->oformat && !(s->oformat->flags & AVFMT_NOFILE))
        avio_closep(&s->pb);
}

void FF_DestroyInstance(FFInstance *i)
{
    if (!i) return;
    if (i->oc) {
        if (i->header_written) av_write_trailer(i->oc);
        if (i->oc->pb) avio_flush(i->oc->pb);
        free_io(i->oc);
        avformat_free_context(i->oc);
    }
    if (i->ic) {
        int custom = i->ic->flags & AVFMT_FLAG_CUSTOM_IO;
        AVIOContext *pb = i->ic->pb;
        avformat_close_input(&i->ic);
        if (custom && pb) { av_freep(&pb->buffer); avio_context_free(&pb); }
    }
    for (int t = 0; t < 2; t++) { avcodec_free_context(&i->cc[t]); av_packet_free(&i->pkt[t]); }
    av_packet_free(&i->rpkt);
    swr_free(&i->swr);
    sws_freeContext(i->enc_sws);
    sws_freeContext(i->sws);
    av_free(i);
}

/* A codec named as an encoder ("libaom-av1") or as a codec ("h264"). */
static enum AVCodecID codec_id(const char *name)
{
    const AVCodec *c = avcodec_find_encoder_by_name(name);
    const AVCodecDescriptor *d = avcodec_descriptor_get_by_name(name);
    return c ? c->id : d ? d->id : AV_CODEC_ID_NONE;
}

/* The codec's own layout with that many channels, else the default one. */
static void channel_layout(const AVCodec *c, int channels, AVChannelLayout *l)
{
    for (const AVChannelLayout *p = c ? c->ch_layouts : NULL; p && p->nb_channels; p++)
        if (p->nb_channels == channels) { av_channel_layout_copy(l, p); return; }
    av_channel_layout_default(l, channels);
}

/* Audio streams 0..audioTracks-1, then the video stream; output to a file or to write_packet. */
int FF_SetOutputFormat2(FFInstance *i, const char *formatName, const char *videoCodec, const char *audioCodec,
                        int audioTracks, int sampleRate, void *opaque, const char *filename, int muxrate,
                        int pkt_size, int (*write_packet)(void *, uint8_t *, int))
{
    AVDictionary *opts = NULL;
    int ret = avformat_alloc_output_context2(&i->oc, NULL, formatName, filename);
    if (ret < 0) return ret;
    for (int t = 0; t < audioTracks; t++) {
        AVStream *st = avformat_new_stream(i->oc, NULL);
        st->codecpar->codec_type = AVMEDIA_TYPE_AUDIO;
        st->codecpar->codec_id = codec_id(audioCodec);
        st->codecpar->sample_rate = sampleRate;
        av_channel_layout_default(&st->codecpar->ch_layout, 2);
        st->time_base = (AVRational){1, 90000};
    }
    if (videoCodec) {
        AVStream *st = avformat_new_stream(i->oc, NULL);
        st->codecpar->codec_type = AVMEDIA_TYPE_VIDEO;
        st->codecpar->codec_id = codec_id(videoCodec);
        st->time_base = (AVRational){1, 90000};
    }
    if (write_packet) {
        uint8_t *buf = av_malloc(pkt_size);
        i->oc->pb = avio_alloc_context(buf, pkt_size, 1, opaque, NULL, write_packet, NULL);
        i->oc->pb->max_packet_size = pkt_size;
        i->oc->flags |= AVFMT_FLAG_CUSTOM_IO;
    } else if ((ret = avio_open(&i->oc->pb, filename, AVIO_FLAG_WRITE)) < 0)
        return ret;
    i->oc->flush_packets = 0;
    if (muxrate > 0) av_dict_set_int(&opts, "muxrate", muxrate, 0);
    ret = avformat_write_header(i->oc, &opts);
    av_dict_free(&opts);
    if (ret < 0) return ret;
    i->header_written = 1;
    return 0;
}

int FF_SetOutputFormat(FFInstance *i, const char *formatName, const char *videoCodec, const char *audioCodec,
                       int sampleRate, void *opaque, const char *filename, int pkt_size,
                       int (*write_packet)(void *, uint8_t *, int))
{
    return FF_SetOutputFormat2(i, formatName, videoCodec, audioCodec, audioCodec ? 1 : 0, sampleRate, opaque,
                               filename, 0, pkt_size, write_packet);
}

/* Timestamps come in 90 kHz; flag 1 marks a key frame. */
int FF_WriteFormat(FFInstance *i, int streamIndex, const uint8_t *buf, int len, int flags, int64_t pts,
                   int64_t dts, int64_t duration)
{
    if (!i->oc || streamIndex < 0 || streamIndex >= (int)i->oc->nb_streams) return AVERROR(EINVAL);
    AVPacket *p = av_packet_alloc();
    int ret = av_new_packet(p, len);
    if (ret >= 0) {
        AVRational tb = i->oc->streams[streamIndex]->time_base;
        memcpy(p->data, buf, len);
        p->stream_index = streamIndex;
        p->flags = (flags & 1) ? AV_PKT_FLAG_KEY : 0;
        p->pts = av_rescale_q(pts, (AVRational){1, 90000}, tb);
        p->dts = av_rescale_q(dts, (AVRational){1, 90000}, tb);
        p->duration = av_rescale_q(duration, (AVRational){1, 90000}, tb);
        ret = av_interleaved_write_frame(i->oc, p);
    }
    av_packet_free(&p);
    return ret;
}

static AVCodecContext *open_context(FFInstance *i, int type, const AVCodec *c)
{
    if (!c) return NULL;
    avcodec_free_context(&i->cc[type]);
    return i->cc[type] = avcodec_alloc_context3(c);
}

/* decode 1: a decoder of raw frames (AAC gets its AudioSpecificConfig from sampleRate and channels);
 * decode 0: an encoder taking sampleFormat, its frame size back in fixedSamplesPerChannel. */
int FF_SetAudioCodec(FFInstance *i, const char *codecName, int sampleFormat, int sampleRate, int channels,
                     int bitRate, int *fixedSamplesPerChannel, int decode)
{
    const AVCodec *c = decode ? avcodec_find_decoder_by_name(codecName) : avcodec_find_encoder_by_name(codecName);
    AVCodecContext *ctx = open_context(i, 1, c);
    if (!ctx) return AVERROR_DECODER_NOT_FOUND;
    ctx->sample_rate = sampleRate;
    channel_layout(c, channels, &ctx->ch_layout);
    ctx->time_base = (AVRational){1, sampleRate};
    if (decode) {
        static const int rates[] = {96000, 88200, 64000, 48000, 44100, 32000, 24000, 22050, 16000, 12000, 11025, 8000, 7350};
        int r = 0, cfg = channels == 8 ? 7 : channels;
        while (r < 12 && rates[r] != sampleRate) r++;
        ctx->extradata = av_mallocz(2 + AV_INPUT_BUFFER_PADDING_SIZE);
        ctx->extradata[0] = (2 << 3) | (r >> 1);
        ctx->extradata[1] = ((r & 1) << 7) | (cfg << 3);
        ctx->extradata_size = 2;
    } else {
        ctx->sample_fmt = c->sample_fmts ? c->sample_fmts[0] : sampleFormat;
        ctx->bit_rate = bitRate;
        i->in_fmt = sampleFormat;
    }
    int ret = avcodec_open2(ctx, c, NULL);
    if (ret < 0) return ret;
    if (!decode) {
        if (fixedSamplesPerChannel) *fixedSamplesPerChannel = ctx->frame_size;
        ret = swr_alloc_set_opts2(&i->swr, &ctx->ch_layout, ctx->sample_fmt, sampleRate, &ctx->ch_layout,
                                  sampleFormat, sampleRate, 0, NULL);
        if (ret >= 0) ret = swr_init(i->swr);
    }
    return ret < 0 ? ret : 0;
}

/* Encoders are set up without B-frames and for low delay, so output order is input order. Pictures go in
 * the encoder's first pixel format: this libswscale's NV12 to NV12 copy leaves the chroma at 0. */
int FF_SetVideoCodec(FFInstance *i, const char *codecName, int pix_fmt, int width, int height, int bitRate,
                     int profile, int timebaseN, int timebaseD, int decode)
{
    enum AVCodecID id = codec_id(codecName);
    const AVCodec *c = decode ? avcodec_find_decoder(id)
                              : avcodec_find_encoder_by_name(codecName) ? avcodec_find_encoder_by_name(codecName)
                                                                         : avcodec_find_encoder(id);
    AVCodecContext *ctx = open_context(i, 0, c);
    if (!ctx) return decode ? AVERROR_DECODER_NOT_FOUND : AVERROR_ENCODER_NOT_FOUND;
    if (!decode) {
        ctx->pix_fmt = c->pix_fmts ? c->pix_fmts[0] : pix_fmt;
        ctx->width = width;
        ctx->height = height;
        ctx->bit_rate = bitRate;
        ctx->time_base = (AVRational){timebaseN, timebaseD};
        ctx->framerate = (AVRational){timebaseD, timebaseN};
        ctx->max_b_frames = 0;
        ctx->gop_size = 300;
        if (profile > 0) ctx->profile = profile;
        av_opt_set(ctx->priv_data, "preset", "ultrafast", 0);
        if (!strncmp(c->name, "libx26", 6)) av_opt_set(ctx->priv_data, "tune", "zerolatency", 0);
        av_opt_set(ctx->priv_data, "x265-params", "log-level=error", 0);
        av_opt_set_int(ctx->priv_data, "forced-idr", 1, 0);
        av_opt_set(ctx->priv_data, "usage", "realtime", 0);
        av_opt_set_int(ctx->priv_data, "cpu-used", 8, 0);
        av_opt_set_int(ctx->priv_data, "lag-in-frames", 0, 0);
    }
    int ret = avcodec_open2(ctx, c, NULL);
    return ret < 0 ? ret : 0;
}

/* The packet is the bytes of buf from offset to len. */
int FF_WritePacket(FFInstance *i, int streamType, uint8_t *buf, int offset, int len, int64_t pts, int64_t dts)
{
    if (!i->cc[streamType] || len <= offset) return AVERROR(EINVAL);
    AVPacket *p = av_packet_alloc();
    int ret = av_new_packet(p, len - offset);
    if (ret >= 0) {
        memcpy(p->data, buf + offset, len - offset);
        p->pts = pts;
        p->dts = dts;
        ret = avcodec_send_packet(i->cc[streamType], p);
    }
    av_packet_free(&p);
    return ret;
}

static void fill_frame(FFFrame *f, AVFrame *fr)
{
    for (int k = 0; k < 8; k++) { f->Data[k] = fr->data[k]; f->Stride[k] = fr->linesize[k]; }
    f->Flags = fr->key_frame;
    f->PTS = fr->pts != AV_NOPTS_VALUE ? fr->pts : fr->best_effort_timestamp;
    f->DTS = fr->pkt_dts;
    f->Duration = fr->pkt_duration;
    f->Width = fr->width;
    f->Height = fr->height;
    f->Format = fr->format;
    f->AspectRatio = fr->sample_aspect_ratio;
    f->NumSamples = fr->nb_samples;
    f->Interlaced = fr->interlaced_frame;
    f->TopFieldFirst = fr->top_field_first;
    f->Channels = fr->ch_layout.nb_channels;
    f->SampleRate = fr->sample_rate;
    f->SampleFormat = fr->nb_samples ? fr->format : -1;
    f->NativePtr = fr;
}

/* One decoded frame, if one is ready. Audio comes as the AAC decoder gives it: planar float. */
int FF_DecodeFrame(FFInstance *i, int streamType, FFFrame *f)
{
    if (!i->cc[streamType]) return AVERROR(EINVAL);
    AVFrame *fr = av_frame_alloc();
    int ret = avcodec_receive_frame(i->cc[streamType], fr);
    if (ret < 0) { av_frame_free(&fr); f->NativePtr = NULL; return ret; }
    fill_frame(f, fr);
    return 0;
}

int FF_ReturnFrame(FFInstance *i, FFFrame *f)
{
    AVFrame *fr = f->NativePtr;
    av_frame_free(&fr);
    f->NativePtr = NULL;
    return 0;
}

/* Hands one raw frame to the encoder: pictures in any pixel format, audio interleaved in the format
 * given to FF_SetAudioCodec. Flags bit 1 asks for a key frame. */
int FF_EncodeFrame(FFInstance *i, int streamType, FFFrame *f)
{
    AVCodecContext *ctx = i->cc[streamType];
    if (!ctx) return AVERROR(EINVAL);
    AVFrame *fr = av_frame_alloc();
    int ret;
    if (streamType == 0) {
        fr->width = ctx->width;
        fr->height = ctx->height;
        fr->format = ctx->pix_fmt;
        if ((ret = av_frame_get_buffer(fr, 0)) >= 0) {
            i->enc_sws = sws_getCachedContext(i->enc_sws, f->Width, f->Height, f->Format, ctx->width, ctx->height,
                                              ctx->pix_fmt, SWS_BILINEAR, NULL, NULL, NULL);
            sws_scale(i->enc_sws, (const uint8_t *const *)f->Data, f->Stride, 0, f->Height, fr->data, fr->linesize);
            fr->pict_type = (f->Flags & 1) ? AV_PICTURE_TYPE_I : AV_PICTURE_TYPE_NONE;
        }
    } else {
        fr->nb_samples = f->NumSamples;
        fr->format = ctx->sample_fmt;
        av_channel_layout_copy(&fr->ch_layout, &ctx->ch_layout);
        fr->sample_rate = ctx->sample_rate;
        if ((ret = av_frame_get_buffer(fr, 0)) >= 0)
            ret = swr_convert(i->swr, fr->data, f->NumSamples, (const uint8_t **)f->Data, f->NumSamples);
    }
    fr->pts = f->PTS;
    if (ret >= 0) ret = avcodec_send_frame(ctx, fr);
    av_frame_free(&fr);
    return ret < 0 ? ret : 0;
}

static void fill_packet(FFPacket *p, AVPacket *pk)
{
    p->StreamIndex = pk->stream_index;
    p->Buffer = pk->data;
    p->Length = pk->size;
    p->Flags = pk->flags;
    p->PTS = pk->pts;
    p->DTS = pk->dts;
    p->Duration = pk->duration;
    p->NativePtr = pk;
}

/* One encoded packet, if one is ready; it stays valid until FF_ReturnPacket. */
int FF_ReadPacket(FFInstance *i, int streamType, FFPacket *p)
{
    if (!i->cc[streamType]) return AVERROR(EINVAL);
    int ret = avcodec_receive_packet(i->cc[streamType], i->pkt[streamType]);
    if (ret < 0) return ret;
    fill_packet(p, i->pkt[streamType]);
    return 0;
}

int FF_ReturnPacket(FFInstance *i, FFPacket *p)
{
    if (p->NativePtr) av_packet_unref(p->NativePtr);
    p->NativePtr = NULL;
    return 0;
}

/* Demuxing from a read_packet callback. The stream information is read first, so that the packets of
 * a PES holding several AAC frames all get their time. */
int FF_SetInputFormat(FFInstance *i, const char *formatName, void *opaque, int pkt_size,
                      int (*read_packet)(void *, uint8_t *, int), int64_t (*seek)(void *, int64_t, int))
{
    const AVInputFormat *fmt = av_find_input_format(formatName);
    uint8_t *buf = av_malloc(pkt_size);
    i->ic = avformat_alloc_context();
    i->ic->pb = avio_alloc_context(buf, pkt_size, 0, opaque, read_packet, NULL, seek);
    i->ic->pb->max_packet_size = pkt_size;
    i->ic->flags |= AVFMT_FLAG_CUSTOM_IO;
    i->ic->max_probe_packets = 1;
    int ret = avformat_open_input(&i->ic, NULL, fmt, NULL);
    if (ret >= 0) ret = avformat_find_stream_info(i->ic, NULL);
    return ret < 0 ? ret : 0;
}

static void stream_info(AVFormatContext *s, int index, FFStreamInfo *info)
{
    memset(info, 0, sizeof(*info));
    info->Index = index;
    if (index < 0) return;
    AVStream *st = s->streams[index];
    info->TimeBase = st->time_base;
    info->FrameRate = st->avg_frame_rate.num ? st->avg_frame_rate : st->r_frame_rate;
    info->AspectRatio = st->sample_aspect_ratio;
    info->Duration = st->duration;
}

int FF_OpenInput(FFInstance *i, const char *filename, FFInputInfo *info)
{
    int ret = avformat_open_input(&i->ic, filename, NULL, NULL);
    if (ret < 0) return ret;
    i->ic->max_probe_packets = 1;
    if ((ret = avformat_find_stream_info(i->ic, NULL)) < 0) return ret;
    info->FormatName = i->ic->iformat->name;
    info->Duration = i->ic->duration;
    info->StartTime = i->ic->start_time;
    stream_info(i->ic, av_find_best_stream(i->ic, AVMEDIA_TYPE_VIDEO, -1, -1, NULL, 0), &info->VideoStream);
    stream_info(i->ic, av_find_best_stream(i->ic, AVMEDIA_TYPE_AUDIO, -1, -1, NULL, 0), &info->AudioStream);
    return 0;
}

/* The next packet of any stream; it stays valid until the next read. The MPEG-TS demuxer of this
 * FFmpeg does not know AV1 and gives it as data; a data stream whose packets start with an AV1
 * temporal delimiter is reported as AV1. */
int FF_ReadFormatPacket(FFInstance *i, FFPacket *p)
{
    av_packet_unref(i->rpkt);
    int ret = av_read_frame(i->ic, i->rpkt);
    if (ret < 0) return ret;
    AVCodecParameters *par = i->ic->streams[i->rpkt->stream_index]->codecpar;
    if (par->codec_id == AV_CODEC_ID_BIN_DATA && i->rpkt->size >= 2 && i->rpkt->data[0] == 0x12 && i->rpkt->data[1] == 0) {
        par->codec_type = AVMEDIA_TYPE_VIDEO;
        par->codec_id = AV_CODEC_ID_AV1;
    }
    fill_packet(p, i->rpkt);
    return 0;
}

int FF_GetStreamCount(FFInstance *i)
{
    return i->ic ? (int)i->ic->nb_streams : 0;
}

int FF_GetStreamInfo(FFInstance *i, int streamIndex, const char **codecName, FFStreamInfo *s)
{
    if (!i->ic || streamIndex < 0 || streamIndex >= (int)i->ic->nb_streams) return AVERROR(EINVAL);
    *codecName = avcodec_get_name(i->ic->streams[streamIndex]->codecpar->codec_id);
    stream_info(i->ic, streamIndex, s);
    return 0;
}

int FF_GetErrorString(char *buffer, int bufferLength, int errCode)
{
    return av_strerror(errCode, buffer, bufferLength);
}

int FF_GetPixelFormatByName(const char *name)
{
    return av_get_pix_fmt(name);
}

int FF_GetNameByPixelFormat(int pix_fmt, const char **name)
{
    *name = av_get_pix_fmt_name(pix_fmt);
    return *name ? 0 : AVERROR(EINVAL);
}

int FF_SetScaler(FFInstance *i, int srcW, int srcH, int srcFormat, int dstW, int dstH, int dstFormat)
{
    i->sws = sws_getCachedContext(i->sws, srcW, srcH, srcFormat, dstW, dstH, dstFormat, SWS_BILINEAR, NULL, NULL, NULL);
    return i->sws ? 0 : AVERROR(EINVAL);
}

int FF_Scale(FFInstance *i, const uint8_t *const srcSlice[], const int srcStride[], int srcSliceY, int srcSliceH,
             uint8_t *const dst[], const int dstStride[])
{
    return i->sws ? sws_scale(i->sws, srcSlice, srcStride, srcSliceY, srcSliceH, dst, dstStride) : AVERROR(EINVAL);
}
