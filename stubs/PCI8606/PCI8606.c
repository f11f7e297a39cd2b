/*
 * Stand-in for the PCI8606 card's native driver library (`Lib "PCI8606"` in src/PCI8606.vb).
 * The real library is a Windows DLL for a device that can't be had here. This file simulates
 * cards in memory so that the declared functions run and give results computed from what they
 * are given; its behaviour is worked out from the declarations, their comments and names only.
 * Built with gcc into libPCI8606.so, which Mono loads for `Lib "PCI8606"`.
 */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define MAX_CARDS 16
#define MAX_HANDLES 64
#define MAX_ERRORS 128
#define MAX_EVENTS 64
#define MAX_SEGMENTS 64
#define FIFO_WORDS 4096
#define BLOCK_BYTES 4096

enum { ERR_HANDLE = 1, ERR_PARAM, ERR_STATE, ERR_TIMEOUT, ERR_ADDRESS, ERR_FILE };

typedef struct {
    int32_t ADMode, FirstChannel, LastChannel, Frequency, GroupInterval, LoopsOfGroup, InputRange,
        TriggerMode, TriggerType, TriggerDir, ClockSource, bClockOutput, TimeoutForNpt;
} PARA_AD;

typedef struct {
    int32_t bNotEmpty, bHalf, bDynamic_Overflow, bStatic_Overflow, bConverting, bTriggerFlag,
        nTriggerPos, nRemainWords;
} STATUS_AD;

/* AD sampling as it runs in time: samples are produced when a call looks at the card. */
typedef struct {
    PARA_AD para;
    int inited, running, triggered;
    double t0;          /* when the current rate took effect */
    int64_t produced;   /* samples produced since t0 */
    int64_t scan;       /* samples produced since Start, for the channel order */
    uint16_t fifo[FIFO_WORDS];
    int head, count, static_overflow;
} AD;

typedef struct {
    int32_t iCurSegmentID, bSegmentSts[MAX_SEGMENTS], bBufferOverflow;
} STATUS_DMA;

/* DMA sampling: the AD's words fill the segments of the caller's buffer in turn. */
typedef struct {
    AD ad;
    void *event;
    int16_t *buf;
    int buf_words, seg_count, seg_size;
    int64_t words, segs_done;
    STATUS_DMA status;
} DMA;

typedef struct {
    int32_t FunctionMode, ClockSource, GateMode, bEnableBuffer, OutputDir, bCoutinue, OutputType;
} PARA_CNT;

/* The counter/timer: the count moves from the loaded value as the local clock runs. */
typedef struct {
    PARA_CNT para;
    int inited, loaded;
    double t0;
    uint32_t count, width;
    int64_t wraps;      /* wraps seen since t0 */
    int32_t overflow, refresh, lost;
} CNT;

typedef struct {
    int handles;        /* open handles on this card */
    AD pro;
    DMA dma;
    CNT cnt;
    double lclk_hz;
    uint8_t do_lines;
    uint8_t regs[6][BLOCK_BYTES];
} Card;

static Card cards[MAX_CARDS];
static int handle_card[MAX_HANDLES + 1]; /* handle n -> card + 1, 0 when closed */
static struct { char func[64]; uint32_t code; char msg[160]; } errors[MAX_ERRORS];
static struct { int used, signaled; } events[MAX_EVENTS];

static double now(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

static void dma_update(DMA *d);

static int fail(const char *func, uint32_t code, const char *fmt, ...)
{
    int i, slot = -1;
    va_list ap;
    for (i = 0; i < MAX_ERRORS && slot < 0; i++)
        if (errors[i].code && strcmp(errors[i].func, func) == 0) slot = i;
    for (i = 0; i < MAX_ERRORS && slot < 0; i++)
        if (!errors[i].code) slot = i;
    if (slot < 0) slot = 0;
    snprintf(errors[slot].func, sizeof errors[slot].func, "%s", func);
    errors[slot].code = code;
    va_start(ap, fmt);
    vsnprintf(errors[slot].msg, sizeof errors[slot].msg, fmt, ap);
    va_end(ap);
    return 0;
}

/* Writes text into a caller's String buffer, never past the characters that came in. */
static void put_text(char *buf, const char *text)
{
    size_t room = strlen(buf);
    size_t n = strlen(text) < room ? strlen(text) : room;
    memcpy(buf, text, n);
    buf[n] = 0;
}

static int device_count(void)
{
    const char *s = getenv("PCI8606_DEVICES");
    int n = s && *s ? atoi(s) : 1;
    return n < 0 ? 0 : n > MAX_CARDS ? MAX_CARDS : n;
}

/* The card that an open handle names, or NULL with a failure recorded for func. */
static Card *card_of(void *h, const char *func)
{
    intptr_t n = (intptr_t)h;
    if (n < 1 || n > MAX_HANDLES || !handle_card[n]) {
        fail(func, ERR_HANDLE, "handle %ld is not open", (long)n);
        return NULL;
    }
    return &cards[handle_card[n] - 1];
}

#define CARD(func) Card *c = card_of(hDevice, func); if (!c) return 0

/* ---- 1. Cards, errors and events ---- */

static int open_card(int id, const char *func)
{
    int n;
    if (id < 0 || id >= device_count())
        return fail(func, ERR_HANDLE, "no card has ID %d", id), -1;
    for (n = 1; n <= MAX_HANDLES; n++)
        if (!handle_card[n]) {
            if (!cards[id].handles) memset(&cards[id], 0, sizeof cards[id]);
            cards[id].handles++;
            handle_card[n] = id + 1;
            return n;
        }
    return fail(func, ERR_STATE, "no handle left"), -1;
}

void *PCI8606_CreateDevice(void *DeviceLgcID)
{
    return (void *)(intptr_t)open_card((int)(intptr_t)DeviceLgcID, "PCI8606_CreateDevice");
}

void *PCI8606_CreateDeviceEx(int DevicePhysID)
{
    return (void *)(intptr_t)open_card(DevicePhysID, "PCI8606_CreateDeviceEx");
}

int PCI8606_GetDeviceCount(void *hDevice)
{
    CARD("PCI8606_GetDeviceCount");
    return device_count();
}

int PCI8606_GetDeviceCurrentID(void *hDevice, int32_t *DeviceLgcID, int32_t *DevicePhysID)
{
    CARD("PCI8606_GetDeviceCurrentID");
    *DeviceLgcID = *DevicePhysID = (int)(c - cards);
    return 1;
}

int PCI8606_ListDeviceDlg(void *hDevice)
{
    int i;
    CARD("PCI8606_ListDeviceDlg");
    for (i = 0; i < device_count(); i++)
        printf("PCI8606 card: logical ID %d, physical ID %d\n", i, i);
    fflush(stdout);
    return 1;
}

int PCI8606_ReleaseDevice(void *hDevice)
{
    CARD("PCI8606_ReleaseDevice");
    c->pro.running = c->dma.ad.running = 0;
    c->handles--;
    handle_card[(intptr_t)hDevice] = 0;
    return 1;
}

uint32_t PCI8606_GetLastErrorEx(const char *strFuncName, char *strErrorMsg)
{
    int i;
    for (i = 0; i < MAX_ERRORS; i++)
        if (errors[i].code && strcmp(errors[i].func, strFuncName) == 0) {
            put_text(strErrorMsg, errors[i].msg);
            return errors[i].code;
        }
    put_text(strErrorMsg, "");
    return 0;
}

int PCI8606_RemoveLastErrorEx(const char *strFuncName)
{
    int i;
    for (i = 0; i < MAX_ERRORS; i++)
        if (strcmp(errors[i].func, strFuncName) == 0) errors[i].code = 0;
    return 1;
}

void *PCI8606_CreateSystemEvent(void)
{
    int i;
    for (i = 0; i < MAX_EVENTS; i++)
        if (!events[i].used) {
            events[i].used = 1;
            events[i].signaled = 0;
            return (void *)(intptr_t)(0x1000 + i);
        }
    fail("PCI8606_CreateSystemEvent", ERR_STATE, "no event left");
    return NULL;
}

static int event_index(void *hEvent)
{
    intptr_t i = (intptr_t)hEvent - 0x1000;
    return i >= 0 && i < MAX_EVENTS && events[i].used ? (int)i : -1;
}

int PCI8606_ReleaseSystemEvent(void *hEvent)
{
    int i = event_index(hEvent);
    if (i < 0)
        return fail("PCI8606_ReleaseSystemEvent", ERR_HANDLE, "event %ld was never given", (long)(intptr_t)hEvent);
    events[i].used = 0;
    return 1;
}

/* ---- 2. AD sampling without DMA ---- */

static int check_para_ad(const PARA_AD *p, const char *func)
{
    if (p->ADMode < 0 || p->ADMode > 1) return fail(func, ERR_PARAM, "ADMode %d is not valid", p->ADMode);
    if (p->FirstChannel < 0 || p->FirstChannel > p->LastChannel || p->LastChannel > 7)
        return fail(func, ERR_PARAM, "channels %d to %d are not 0 <= first <= last <= 7", p->FirstChannel, p->LastChannel);
    if (p->Frequency <= 0) return fail(func, ERR_PARAM, "Frequency %d is not above 0", p->Frequency);
    if (p->InputRange < 0 || p->InputRange > 7) return fail(func, ERR_PARAM, "InputRange %d is not valid", p->InputRange);
    if (p->TriggerMode < 0 || p->TriggerMode > 1 || p->TriggerType < 0 || p->TriggerType > 1 ||
        p->TriggerDir < 0 || p->TriggerDir > 2)
        return fail(func, ERR_PARAM, "trigger mode, type or direction is not valid");
    if (p->ClockSource < 0 || p->ClockSource > 1 || p->bClockOutput < 0 || p->bClockOutput > 1)
        return fail(func, ERR_PARAM, "ClockSource or bClockOutput is not valid");
    return 1;
}

/* The 12-bit offset-binary code of a channel's voltage (PCI8606_AI_MV) in a range. */
static uint16_t sample(int channel, int range)
{
    const char *s = getenv("PCI8606_AI_MV");
    double mv = 0, span = range < 4 ? 20000 >> range : 10000 >> (range - 4);
    double low = range < 4 ? -span / 2 : 0, code;
    int i;
    for (i = 0; s && *s && i < channel; i++) {
        s = strchr(s, ',');
        if (s) s++;
    }
    if (s && *s && *s != ',') mv = strtod(s, NULL);
    code = (mv - low) * 4096 / span;
    return code < 0 ? 0 : code > 4095 ? 4095 : (uint16_t)code;
}

/* The codes of the scanned channels, FirstChannel to LastChannel, read once per look at the card;
 * word i since Start is codes[i % n]. Returns n. */
static int scan_codes(const AD *a, uint16_t codes[8])
{
    int i, n = a->para.LastChannel - a->para.FirstChannel + 1;
    for (i = 0; i < n; i++) codes[i] = sample(a->para.FirstChannel + i, a->para.InputRange);
    return n;
}

static void start_ad(AD *a)
{
    a->running = 1;
    a->triggered = a->para.TriggerMode == 0;
    a->head = a->count = a->static_overflow = 0;
    a->produced = a->scan = 0;
    a->t0 = now();
}

/* Produces the samples due since the last look: into the FIFO, or as counted DMA words. */
static int64_t advance(AD *a, int to_fifo)
{
    int64_t due, i;
    uint16_t codes[8];
    int n;
    if (!a->running || !a->triggered) return 0;
    due = (int64_t)((now() - a->t0) * a->para.Frequency) - a->produced;
    a->produced += due;
    if (!to_fifo || due <= 0) return due;
    n = scan_codes(a, codes);
    for (i = 0; i < due; i++, a->scan++) {
        if (a->count == FIFO_WORDS) {
            a->static_overflow = 1;
            continue;
        }
        a->fifo[(a->head + a->count++) % FIFO_WORDS] = codes[a->scan % n];
    }
    return due;
}

static int read_fifo(AD *a, int16_t *buf, int words)
{
    int i;
    for (i = 0; i < words; i++) {
        buf[i] = (int16_t)a->fifo[a->head];
        a->head = (a->head + 1) % FIFO_WORDS;
    }
    a->count -= words;
    return words;
}

int PCI8606_InitDeviceProAD(void *hDevice, PARA_AD *pADPara)
{
    CARD("PCI8606_InitDeviceProAD");
    if (!check_para_ad(pADPara, "PCI8606_InitDeviceProAD")) return 0;
    memset(&c->pro, 0, sizeof c->pro);
    c->pro.para = *pADPara;
    c->pro.inited = 1;
    return 1;
}

int PCI8606_StartDeviceProAD(void *hDevice)
{
    CARD("PCI8606_StartDeviceProAD");
    if (!c->pro.inited) return fail("PCI8606_StartDeviceProAD", ERR_STATE, "AD is not initialised");
    start_ad(&c->pro);
    return 1;
}

int PCI8606_SetDevFrequencyAD(void *hDevice, int nFrequency)
{
    AD *a;
    CARD("PCI8606_SetDevFrequencyAD");
    if (nFrequency <= 0) return fail("PCI8606_SetDevFrequencyAD", ERR_PARAM, "frequency %d is not above 0", nFrequency);
    if (c->dma.ad.running) {
        dma_update(&c->dma);
        a = &c->dma.ad;
    } else {
        advance(&c->pro, 1);
        a = &c->pro;
    }
    a->para.Frequency = nFrequency;
    a->t0 = now();
    a->produced = 0;
    return 1;
}

int PCI8606_GetDevTriggerPos(void *hDevice, uint32_t *nTriggerPos)
{
    CARD("PCI8606_GetDevTriggerPos");
    *nTriggerPos = 0; /* the trigger comes at Start, when the FIFO is empty */
    return 1;
}

int PCI8606_ReadDeviceProAD_Npt(void *hDevice, int16_t *ADBuffer, int nReadSizeWords, int32_t *nRetSizeWords)
{
    const char *func = "PCI8606_ReadDeviceProAD_Npt";
    double deadline;
    CARD(func);
    *nRetSizeWords = 0;
    if (!c->pro.running) return fail(func, ERR_STATE, "AD is not started");
    if (nReadSizeWords <= 0) return fail(func, ERR_PARAM, "nReadSizeWords %d is not above 0", nReadSizeWords);
    deadline = now() + c->pro.para.TimeoutForNpt * 100e-6;
    for (advance(&c->pro, 1); !c->pro.count && now() < deadline; advance(&c->pro, 1))
        usleep(100);
    if (!c->pro.count) return fail(func, ERR_TIMEOUT, "no sample came in time");
    *nRetSizeWords = read_fifo(&c->pro, ADBuffer, nReadSizeWords < c->pro.count ? nReadSizeWords : c->pro.count);
    return 1;
}

int PCI8606_ReadDeviceProAD_Half(void *hDevice, int16_t *ADBuffer, int nReadSizeWords, int32_t *nRetSizeWords)
{
    const char *func = "PCI8606_ReadDeviceProAD_Half";
    CARD(func);
    *nRetSizeWords = 0;
    if (!c->pro.running) return fail(func, ERR_STATE, "AD is not started");
    if (nReadSizeWords <= 0 || nReadSizeWords > FIFO_WORDS / 2)
        return fail(func, ERR_PARAM, "nReadSizeWords %d is not 1 to 2048", nReadSizeWords);
    advance(&c->pro, 1);
    if (c->pro.count < FIFO_WORDS / 2) return fail(func, ERR_STATE, "the FIFO is not half full");
    *nRetSizeWords = read_fifo(&c->pro, ADBuffer, nReadSizeWords);
    return 1;
}

int PCI8606_GetDevStatusProAD(void *hDevice, STATUS_AD *pADStatus)
{
    AD *a;
    CARD("PCI8606_GetDevStatusProAD");
    a = &c->pro;
    advance(a, 1);
    pADStatus->bNotEmpty = a->count > 0;
    pADStatus->bHalf = a->count >= FIFO_WORDS / 2;
    pADStatus->bDynamic_Overflow = a->count == FIFO_WORDS;
    pADStatus->bStatic_Overflow = a->static_overflow;
    pADStatus->bConverting = a->running && a->triggered;
    pADStatus->bTriggerFlag = a->running && a->triggered;
    pADStatus->nTriggerPos = 0;
    pADStatus->nRemainWords = a->count;
    return 1;
}

int PCI8606_StopDeviceProAD(void *hDevice)
{
    CARD("PCI8606_StopDeviceProAD");
    c->pro.running = c->pro.static_overflow = 0;
    return 1;
}

int PCI8606_ReleaseDeviceProAD(void *hDevice)
{
    CARD("PCI8606_ReleaseDeviceProAD");
    memset(&c->pro, 0, sizeof c->pro);
    return 1;
}

/* ---- 3. AD sampling with DMA ---- */

/* Writes the words produced since the last look into their segments, and marks those they complete. */
static void dma_update(DMA *d)
{
    int seg, e = event_index(d->event);
    int64_t due = advance(&d->ad, 0), at;
    uint16_t codes[8];
    int n = scan_codes(&d->ad, codes);
    for (; due > 0; due--, d->words++) {
        at = d->words % ((int64_t)d->seg_count * d->seg_size);
        if (at < d->buf_words)
            d->buf[at] = (int16_t)codes[d->words % n];
    }
    for (; d->segs_done < d->words / d->seg_size; d->segs_done++) {
        seg = (int)(d->segs_done % d->seg_count);
        if (d->status.bSegmentSts[seg]) d->status.bBufferOverflow = 1;
        d->status.bSegmentSts[seg] = 1;
        if (e >= 0) events[e].signaled = 1;
    }
    d->status.iCurSegmentID = (int)(d->segs_done % d->seg_count);
}

int PCI8606_InitDeviceDmaAD(void *hDevice, void **hDmaEvent, int16_t *ADBuffer, int nReadSizeWords,
                            int nSegmentCount, int nSegmentSizeWords, PARA_AD *pADPara)
{
    const char *func = "PCI8606_InitDeviceDmaAD";
    CARD(func);
    if (!check_para_ad(pADPara, func)) return 0;
    if (nSegmentCount < 1 || nSegmentCount > MAX_SEGMENTS)
        return fail(func, ERR_PARAM, "nSegmentCount %d is not 1 to %d", nSegmentCount, MAX_SEGMENTS);
    if (nSegmentSizeWords <= 0) return fail(func, ERR_PARAM, "nSegmentSizeWords %d is not above 0", nSegmentSizeWords);
    memset(&c->dma, 0, sizeof c->dma);
    c->dma.ad.para = *pADPara;
    c->dma.ad.inited = 1;
    c->dma.event = *hDmaEvent;
    c->dma.buf = ADBuffer;
    c->dma.buf_words = nReadSizeWords;
    c->dma.seg_count = nSegmentCount;
    c->dma.seg_size = nSegmentSizeWords;
    return 1;
}

int PCI8606_StartDeviceDmaAD(void *hDevice)
{
    CARD("PCI8606_StartDeviceDmaAD");
    if (!c->dma.ad.inited) return fail("PCI8606_StartDeviceDmaAD", ERR_STATE, "DMA AD is not initialised");
    start_ad(&c->dma.ad);
    c->dma.words = c->dma.segs_done = 0;
    memset(&c->dma.status, 0, sizeof c->dma.status);
    return 1;
}

int PCI8606_GetDevStatusDmaAD(void *hDevice, STATUS_DMA *pDMAStatus)
{
    CARD("PCI8606_GetDevStatusDmaAD");
    if (!c->dma.ad.inited) return fail("PCI8606_GetDevStatusDmaAD", ERR_STATE, "DMA AD is not initialised");
    dma_update(&c->dma);
    *pDMAStatus = c->dma.status;
    return 1;
}

int PCI8606_SetDevStatusDmaAD(void *hDevice, int iClrBufferID)
{
    CARD("PCI8606_SetDevStatusDmaAD");
    if (iClrBufferID < 0 || iClrBufferID >= c->dma.seg_count)
        return fail("PCI8606_SetDevStatusDmaAD", ERR_PARAM, "segment %d is not 0 to %d", iClrBufferID, c->dma.seg_count - 1);
    dma_update(&c->dma);
    c->dma.status.bSegmentSts[iClrBufferID] = 0;
    return 1;
}

int PCI8606_StopDeviceDmaAD(void *hDevice)
{
    CARD("PCI8606_StopDeviceDmaAD");
    if (c->dma.ad.inited) dma_update(&c->dma);
    c->dma.ad.running = 0;
    return 1;
}

int PCI8606_ReleaseDeviceDmaAD(void *hDevice)
{
    CARD("PCI8606_ReleaseDeviceDmaAD");
    memset(&c->dma, 0, sizeof c->dma);
    return 1;
}

/* ---- 4. Saved parameters: name=value lines in a file per card ---- */

static const char *const AD_FIELDS[13] = {
    "ADMode", "FirstChannel", "LastChannel", "Frequency", "GroupInterval", "LoopsOfGroup", "InputRange",
    "TriggerMode", "TriggerType", "TriggerDir", "ClockSource", "bClockOutput", "TimeoutForNpt"};
static const PARA_AD AD_DEFAULTS = {0, 0, 7, 100000, 50, 1, 0, 0, 0, 0, 0, 0, 1000};

static void para_path(Card *c, char *path, size_t size)
{
    const char *dir = getenv("PCI8606_PARA_DIR");
    snprintf(path, size, "%s/PCI8606-%d.ini", dir && *dir ? dir : ".", (int)(c - cards));
}

/* Copies the saved text of name into value (256 chars); 0 where nothing is saved. */
static int para_get(Card *c, const char *name, char *value)
{
    char path[4096], line[512];
    size_t n = strlen(name);
    int found = 0;
    FILE *f;
    para_path(c, path, sizeof path);
    if (!(f = fopen(path, "r"))) return 0;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, name, n) == 0 && line[n] == '=') {
            line[strcspn(line, "\n")] = 0;
            snprintf(value, 256, "%s", line + n + 1);
            found = 1;
        }
    fclose(f);
    return found;
}

static int para_set(Card *c, const char *name, const char *value, const char *func)
{
    char path[4096], line[512], *kept = NULL;
    size_t n = strlen(name), len = 0;
    FILE *f;
    para_path(c, path, sizeof path);
    if ((f = fopen(path, "r"))) {
        while (fgets(line, sizeof line, f))
            if (!(strncmp(line, name, n) == 0 && line[n] == '=')) {
                kept = realloc(kept, len + strlen(line) + 1);
                strcpy(kept + len, line);
                len += strlen(line);
            }
        fclose(f);
    }
    if (!(f = fopen(path, "w"))) {
        free(kept);
        return fail(func, ERR_FILE, "cannot write %s", path);
    }
    fprintf(f, "%.*s%s=%s\n", (int)len, kept ? kept : "", name, value);
    fclose(f);
    free(kept);
    return 1;
}

static int save_para_ad(Card *c, const PARA_AD *p, const char *func)
{
    char value[16];
    int i;
    for (i = 0; i < 13; i++) {
        snprintf(value, sizeof value, "%d", ((const int32_t *)p)[i]);
        if (!para_set(c, AD_FIELDS[i], value, func)) return 0;
    }
    return 1;
}

int PCI8606_SaveParaAD(void *hDevice, PARA_AD *pADPara)
{
    CARD("PCI8606_SaveParaAD");
    return save_para_ad(c, pADPara, "PCI8606_SaveParaAD");
}

int PCI8606_LoadParaAD(void *hDevice, PARA_AD *pADPara)
{
    char value[256];
    int i;
    CARD("PCI8606_LoadParaAD");
    for (i = 0; i < 13; i++)
        ((int32_t *)pADPara)[i] = para_get(c, AD_FIELDS[i], value) ? atoi(value) : ((const int32_t *)&AD_DEFAULTS)[i];
    return 1;
}

int PCI8606_ResetParaAD(void *hDevice, PARA_AD *pADPara)
{
    CARD("PCI8606_ResetParaAD");
    *pADPara = AD_DEFAULTS;
    return save_para_ad(c, pADPara, "PCI8606_ResetParaAD");
}

int PCI8606_SaveParaInt(void *hDevice, const char *strParaName, int nValue)
{
    char value[16];
    CARD("PCI8606_SaveParaInt");
    snprintf(value, sizeof value, "%d", nValue);
    return para_set(c, strParaName, value, "PCI8606_SaveParaInt");
}

int PCI8606_LoadParaInt(void *hDevice, const char *strParaName, int nDefaultVal)
{
    char value[256];
    CARD("PCI8606_LoadParaInt");
    return para_get(c, strParaName, value) ? atoi(value) : nDefaultVal;
}

int PCI8606_SaveParaString(void *hDevice, const char *strParaName, const char *strParaVal)
{
    CARD("PCI8606_SaveParaString");
    return para_set(c, strParaName, strParaVal, "PCI8606_SaveParaString");
}

int PCI8606_LoadParaString(void *hDevice, const char *strParaName, char *strParaVal, const char *strDefaultVal)
{
    char value[256];
    CARD("PCI8606_LoadParaString");
    put_text(strParaVal, para_get(c, strParaName, value) ? value : strDefaultVal);
    return 1;
}

/* ---- 5. Counter/timer ---- */

static uint32_t cnt_now(Card *c)
{
    CNT *t = &c->cnt;
    int64_t ticks, wraps;
    if (!t->loaded || t->para.ClockSource != 0 || t->para.GateMode != 0) return t->count;
    ticks = (int64_t)((now() - t->t0) * c->lclk_hz);
    if (t->para.FunctionMode == 1)
        wraps = ticks > t->count ? (ticks - t->count - 1) / 0x100000000LL + 1 : 0;
    else
        wraps = (t->count + ticks) / 0x100000000LL;
    if (wraps > t->wraps) t->overflow = 1, t->wraps = wraps;
    return (uint32_t)(t->para.FunctionMode == 1 ? t->count - ticks : t->count + ticks);
}

int PCI8606_InitDeviceCNT(void *hDevice, PARA_CNT *pCNTPara)
{
    PARA_CNT *p = pCNTPara;
    CARD("PCI8606_InitDeviceCNT");
    if (p->FunctionMode < 0 || p->FunctionMode > 1 || p->ClockSource < 0 || p->ClockSource > 1 ||
        p->GateMode < 0 || p->GateMode > 8 || p->OutputDir < 0 || p->OutputDir > 1 ||
        p->OutputType < 0 || p->OutputType > 1)
        return fail("PCI8606_InitDeviceCNT", ERR_PARAM, "mode %d, clock %d, gate %d, output %d/%d is not valid",
                    p->FunctionMode, p->ClockSource, p->GateMode, p->OutputDir, p->OutputType);
    memset(&c->cnt, 0, sizeof c->cnt);
    c->cnt.para = *p;
    c->cnt.inited = 1;
    return 1;
}

uint32_t PCI8606_SetLCLKFreqCNT(void *hDevice, double Frequency)
{
    CARD("PCI8606_SetLCLKFreqCNT");
    if (!(Frequency > 0)) return fail("PCI8606_SetLCLKFreqCNT", ERR_PARAM, "frequency %g is not above 0", Frequency);
    c->cnt.count = cnt_now(c);
    c->cnt.t0 = now();
    c->cnt.wraps = 0;
    c->lclk_hz = Frequency;
    return 1;
}

int PCI8606_SetDeviceCNT(void *hDevice, uint32_t CNTVal, uint32_t WidthVal)
{
    CNT *t;
    CARD("PCI8606_SetDeviceCNT");
    t = &c->cnt;
    if (!t->inited) return fail("PCI8606_SetDeviceCNT", ERR_STATE, "the counter is not initialised");
    if (t->para.bEnableBuffer) {
        if (t->refresh) t->lost = 1;
        t->refresh = 1;
    }
    t->count = CNTVal;
    t->width = WidthVal;
    t->t0 = now();
    t->wraps = 0;
    t->loaded = 1;
    return 1;
}

uint32_t PCI8606_GetDeviceCNT(void *hDevice, uint32_t *pCNTVal, uint32_t *pWidthVal)
{
    CARD("PCI8606_GetDeviceCNT");
    if (!c->cnt.inited) return fail("PCI8606_GetDeviceCNT", ERR_STATE, "the counter is not initialised");
    *pCNTVal = cnt_now(c);
    *pWidthVal = c->cnt.width;
    return 1;
}

int PCI8606_GetDevStatusCNT(void *hDevice, int32_t *bOverflow, int32_t *bBufferRefresh, int32_t *bBufferLost)
{
    CARD("PCI8606_GetDevStatusCNT");
    cnt_now(c);
    *bOverflow = c->cnt.overflow;
    *bBufferRefresh = c->cnt.refresh;
    *bBufferLost = c->cnt.lost;
    return 1;
}

int PCI8606_ClrDevStatusCNT(void *hDevice, int32_t bClrOverflow, int32_t bClrBufferRefresh, int32_t bClrBufferLost)
{
    CARD("PCI8606_ClrDevStatusCNT");
    cnt_now(c);
    if (bClrOverflow) c->cnt.overflow = 0;
    if (bClrBufferRefresh) c->cnt.refresh = 0;
    if (bClrBufferLost) c->cnt.lost = 0;
    return 1;
}

int PCI8606_ReleaseDeviceCNT(void *hDevice)
{
    CARD("PCI8606_ReleaseDeviceCNT");
    memset(&c->cnt, 0, sizeof c->cnt);
    return 1;
}

/* ---- 6. Digital I/O: the DO lines are wired to the DI lines ---- */

int PCI8606_GetDeviceDI(void *hDevice, uint8_t *bDISts)
{
    CARD("PCI8606_GetDeviceDI");
    *bDISts = c->do_lines;
    return 1;
}

int PCI8606_SetDeviceDO(void *hDevice, uint8_t *bDOSts)
{
    CARD("PCI8606_SetDeviceDO");
    c->do_lines = *bDOSts;
    return 1;
}

int PCI8606_RetDeviceDO(void *hDevice, uint8_t *bDOSts)
{
    CARD("PCI8606_RetDeviceDO");
    *bDOSts = c->do_lines;
    return 1;
}

/* ---- 7. Registers and ports ---- */

#define LINEAR_BASE 0x10000000    /* card k's register block r stands at LINEAR_BASE + (6k + r) * BLOCK_STRIDE */
#define BLOCK_STRIDE 0x10000
#define PCI_BAR(k) (0x60000000 + (k) * 0x100000)

static uint8_t ports[65536];

int PCI8606_GetDeviceBar(void *hDevice, int32_t *pulPCIBar)
{
    CARD("PCI8606_GetDeviceBar");
    *pulPCIBar = PCI_BAR((int)(c - cards));
    return 1;
}

int PCI8606_GetDeviceAddr(void *hDevice, int32_t *LinearAddr, int32_t *PhysAddr, int RegisterID)
{
    int k;
    CARD("PCI8606_GetDeviceAddr");
    if (RegisterID < 0 || RegisterID > 5) return fail("PCI8606_GetDeviceAddr", ERR_PARAM, "RegisterID %d is not 0 to 5", RegisterID);
    k = (int)(c - cards);
    *LinearAddr = LINEAR_BASE + (6 * k + RegisterID) * BLOCK_STRIDE;
    *PhysAddr = PCI_BAR(k) + RegisterID * BLOCK_BYTES;
    return 1;
}

/* The bytes at LinearAddr + OffsetBytes, inside one of the card's register blocks. */
static uint8_t *reg_at(void *hDevice, int32_t LinearAddr, int32_t OffsetBytes, int size, const char *func)
{
    int64_t rel, r, in;
    CARD(func);
    rel = (int64_t)LinearAddr + OffsetBytes - LINEAR_BASE - (int64_t)(c - cards) * 6 * BLOCK_STRIDE;
    r = rel >= 0 ? rel / BLOCK_STRIDE : -1;
    in = rel - r * BLOCK_STRIDE;
    if (r < 0 || r > 5 || in + size > BLOCK_BYTES)
        return fail(func, ERR_ADDRESS, "0x%X + %d is outside the card's register blocks", LinearAddr, OffsetBytes), NULL;
    return &c->regs[r][in];
}

static uint8_t *port_at(void *hDevice, int32_t nPort, int size, const char *func)
{
    CARD(func);
    if (nPort < 0 || nPort + size > (int)sizeof ports)
        return fail(func, ERR_ADDRESS, "port 0x%X is outside the I/O space", nPort), NULL;
    return &ports[nPort];
}

/* Stores and loads little-endian. */
static int put(uint8_t *p, uint32_t value, int size)
{
    int i;
    for (i = 0; p && i < size; i++) p[i] = (uint8_t)(value >> 8 * i);
    return p != NULL;
}

static uint32_t get(const uint8_t *p, int size)
{
    uint32_t value = 0;
    int i;
    for (i = 0; p && i < size; i++) value |= (uint32_t)p[i] << 8 * i;
    return value;
}

#define REGISTER(type, size, Write, Read)                                                              \
    int Write(void *hDevice, int32_t LinearAddr, int32_t OffsetBytes, type Value)                       \
    {                                                                                                  \
        return put(reg_at(hDevice, LinearAddr, OffsetBytes, size, #Write), (uint32_t)Value, size);    \
    }                                                                                                  \
    type Read(void *hDevice, int32_t LinearAddr, int32_t OffsetBytes)                                  \
    {                                                                                                  \
        return (type)get(reg_at(hDevice, LinearAddr, OffsetBytes, size, #Read), size);                \
    }
REGISTER(uint8_t, 1, PCI8606_WriteRegisterByte, PCI8606_ReadRegisterByte)
REGISTER(int32_t, 2, PCI8606_WriteRegisterWord, PCI8606_ReadRegisterWord)
REGISTER(int32_t, 4, PCI8606_WriteRegisterUInt32, PCI8606_ReadRegisterUInt32)

#define PORT(type, size, Write, Read)                                                                  \
    int Write(void *hDevice, int32_t nPort, type Value)                                                \
    {                                                                                                  \
        return put(port_at(hDevice, nPort, size, #Write), (uint32_t)Value, size);                      \
    }                                                                                                  \
    type Read(void *hDevice, int32_t nPort)                                                            \
    {                                                                                                  \
        return (type)get(port_at(hDevice, nPort, size, #Read), size);                                  \
    }
PORT(uint8_t, 1, PCI8606_WritePortByte, PCI8606_ReadPortByte)
PORT(int32_t, 2, PCI8606_WritePortWord, PCI8606_ReadPortWord)
PORT(int32_t, 4, PCI8606_WritePortUInt32, PCI8606_ReadPortUInt32)
