/*
 * Stand-in for libfaac.dll, which is not to be had here: the five calls FAACEncoder makes, encoding
 * AAC LC from 16-bit PCM through libavcodec's AAC encoder. faacEncConfiguration is laid out as in
 * libfaac's header, with its unsigned long fields 32 bits wide as on Windows. channel_map[c] names
 * the input channel that becomes channel c of the AAC bitstream; outputformat 1 gives ADTS frames.
 */
#include <string.h>
#include <libavcodec/avcodec.h>

typedef struct {
    int version;
    char *name, *copyright;
    unsigned int mpegVersion, aacObjectType, allowMidside, useLfe, useTns;
    uint32_t bitRate;
    unsigned int bandWidth;
    uint32_t quantqual;
    unsigned int outputFormat;
    void *psymodellist;
    unsigned int psymodelidx, inputFormat;
    int shortctl;
    int channel_map[64];
    int pnslevel;
} faacEncConfiguration;

typedef struct {
    faacEncConfiguration config;
    unsigned int sampleRate, channels;
    AVCodecContext *ctx;
    AVPacket *pkt;
} faacEncoder;

/* Where libavcodec's AAC encoder takes each bitstream channel in its input layout. */
static const int bitstream_to_layout[8][8] = {
    {0}, {0, 1}, {2, 0, 1}, {2, 0, 1, 3}, {2, 0, 1, 3, 4}, {2, 0, 1, 4, 5, 3}, {0, 1, 2, 3, 4, 5, 6},
    {2, 0, 1, 6, 7, 4, 5, 3}};
static const unsigned int rates[] = {96000, 88200, 64000, 48000, 44100, 32000, 24000, 22050, 16000, 12000, 11025, 8000, 7350};

faacEncoder *faacEncOpen(unsigned int sampleRate, unsigned int numChannels, unsigned int *inputSamples,
                         unsigned int *maxOutputBytes)
{
    if (numChannels < 1 || numChannels > 8) return NULL;
    faacEncoder *h = calloc(1, sizeof(faacEncoder));
    h->sampleRate = sampleRate;
    h->channels = numChannels;
    h->config.version = 105;
    h->config.name = "libavcodec aac";
    h->config.copyright = "";
    h->config.aacObjectType = 2;
    h->config.bitRate = 64000;
    h->config.outputFormat = 1;
    h->config.inputFormat = 1;
    for (int c = 0; c < 64; c++) h->config.channel_map[c] = c;
    *inputSamples = 1024 * numChannels;
    *maxOutputBytes = 768 * numChannels + 7;
    return h;
}

faacEncConfiguration *faacEncGetCurrentConfiguration(faacEncoder *h)
{
    return &h->config;
}

/* Only AAC LC from 16-bit input is had here; anything else is refused with 0. */
int faacEncSetConfiguration(faacEncoder *h, faacEncConfiguration *config)
{
    if (config != &h->config) h->config = *config;
    if (h->config.aacObjectType != 2 || h->config.inputFormat != 1) return 0;
    const AVCodec *c = avcodec_find_encoder(AV_CODEC_ID_AAC);
    avcodec_free_context(&h->ctx);
    h->ctx = avcodec_alloc_context3(c);
    h->ctx->sample_rate = h->sampleRate;
    h->ctx->sample_fmt = AV_SAMPLE_FMT_FLTP;
    h->ctx->bit_rate = (int64_t)h->config.bitRate * h->channels;
    h->ctx->time_base = (AVRational){1, h->sampleRate};
    av_channel_layout_default(&h->ctx->ch_layout, h->channels);
    for (const AVChannelLayout *p = c->ch_layouts; p && p->nb_channels; p++)
        if (p->nb_channels == (int)h->channels) { av_channel_layout_copy(&h->ctx->ch_layout, p); break; }
    if (avcodec_open2(h->ctx, c, NULL) < 0) return 0;
    if (!h->pkt) h->pkt = av_packet_alloc();
    return 1;
}

/* Encodes one block of samplesInput interleaved 16-bit samples; returns the bytes written, 0 while
 * the encoder still holds the frame, or -1. */
int faacEncEncode(faacEncoder *h, int32_t *inputBuffer, unsigned int samplesInput, unsigned char *outputBuffer,
                  unsigned int bufferSize)
{
    const int16_t *in = (const int16_t *)inputBuffer;
    int n = samplesInput / h->channels, ret;
    if (!h->ctx) return -1;
    AVFrame *fr = av_frame_alloc();
    fr->nb_samples = n;
    fr->format = AV_SAMPLE_FMT_FLTP;
    fr->sample_rate = h->sampleRate;
    av_channel_layout_copy(&fr->ch_layout, &h->ctx->ch_layout);
    if ((ret = av_frame_get_buffer(fr, 0)) >= 0) {
        for (unsigned int c = 0; c < h->channels; c++) {
            float *dst = (float *)fr->data[bitstream_to_layout[h->channels - 1][c]];
            for (int s = 0; s < n; s++) dst[s] = in[s * h->channels + h->config.channel_map[c]] / 32768.0f;
        }
        ret = avcodec_send_frame(h->ctx, fr);
    }
    av_frame_free(&fr);
    if (ret < 0) return -1;
    ret = avcodec_receive_packet(h->ctx, h->pkt);
    if (ret == AVERROR(EAGAIN)) return 0;
    if (ret < 0) return -1;
    int head = h->config.outputFormat == 1 ? 7 : 0, len = h->pkt->size + head;
    if ((unsigned int)len > bufferSize) { av_packet_unref(h->pkt); return -1; }
    if (head) {
        int r = 0, cfg = h->channels == 8 ? 7 : h->channels;
        while (r < 12 && rates[r] != h->sampleRate) r++;
        outputBuffer[0] = 0xFF;
        outputBuffer[1] = 0xF1;
        outputBuffer[2] = (1 << 6) | (r << 2) | (cfg >> 2);
        outputBuffer[3] = ((cfg & 3) << 6) | (len >> 11);
        outputBuffer[4] = (len >> 3) & 0xFF;
        outputBuffer[5] = ((len & 7) << 5) | 0x1F;
        outputBuffer[6] = 0xFC;
    }
    memcpy(outputBuffer + head, h->pkt->data, h->pkt->size);
    av_packet_unref(h->pkt);
    return len;
}

int faacEncClose(faacEncoder *h)
{
    if (!h) return 0;
    avcodec_free_context(&h->ctx);
    av_packet_free(&h->pkt);
    free(h);
    return 0;
}
