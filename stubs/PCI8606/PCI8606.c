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
    int handles;        /* open handles on this card */
} Card;

static Card cards[MAX_CARDS];
static int handle_card[MAX_HANDLES + 1]; /* handle n -> card + 1, 0 when closed */
static struct { char func[64]; uint32_t code; char msg[160]; } errors[MAX_ERRORS];
static struct { int used, signaled; } events[MAX_EVENTS];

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

int PCI8606_CreateDevice(void *DeviceLgcID)
{
    return open_card((int)(intptr_t)DeviceLgcID, "PCI8606_CreateDevice");
}

int PCI8606_CreateDeviceEx(int DevicePhysID)
{
    return open_card(DevicePhysID, "PCI8606_CreateDeviceEx");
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
