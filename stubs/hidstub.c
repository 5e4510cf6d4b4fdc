/* Stand-in for Windows' HID API (hid.dll, setupapi.dll, kernel32.dll, user32.dll) and for the
 * USB panel meter behind it. Only the entry points that Functions.vb declares are here; a Mono
 * dllmap sends the four DLL names to this library. It enumerates one meter (vendor 1240, product
 * 63, 65-byte reports) and answers each output report from its own state. With HIDSTUB_NO_METER
 * set in the environment it enumerates no meter. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define PATH "\\\\?\\hid#vid_04d8&pid_003f#stand-in#{4d1e55b2-f16f-11cf-88cb-001111000030}"
#define REPORT 65
#define FIRST_HANDLE 0x7100

static unsigned char reply[REPORT], cal[256];
static int replyReady;
static intptr_t nextEvent = 0x7200, signalled;

static int present(void) { return getenv("HIDSTUB_NO_METER") == NULL; }

/* hid.dll */
void HidD_GetHidGuid(unsigned char *guid) { memcpy(guid, "\xb2\x55\x1e\x4d\x6f\xf1\xcf\x11\x88\xcb\x00\x11\x11\x00\x00\x30", 16); }

int HidD_GetAttributes(intptr_t h, unsigned char *attr)
{
    uint16_t ids[3] = {1240, 63, 0x0100};
    memcpy(attr + 4, ids, sizeof ids);
    return 1;
}

int HidD_GetPreparsedData(intptr_t h, intptr_t *data) { *data = 1; return 1; }
int HidD_FreePreparsedData(intptr_t data) { return 1; }

int HidP_GetCaps(intptr_t data, int16_t *caps)
{
    memset(caps, 0, 32 * sizeof(int16_t)); /* the whole HIDP_CAPS */
    caps[0] = 1;          /* Usage */
    caps[1] = (int16_t)0xFF00; /* UsagePage: vendor defined */
    caps[2] = REPORT;     /* InputReportByteLength */
    caps[3] = REPORT;     /* OutputReportByteLength */
    return 0x00110000;    /* HIDP_STATUS_SUCCESS */
}

int HidD_FlushQueue(intptr_t h) { replyReady = 0; return 1; }
int HidD_GetNumInputBuffers(intptr_t h, int *n) { *n = 32; return 1; }
int HidD_SetNumInputBuffers(intptr_t h, int n) { return 1; }

/* setupapi.dll */
intptr_t SetupDiGetClassDevs(void *guid, intptr_t e, intptr_t w, int flags) { return 1; }

int SetupDiEnumDeviceInterfaces(intptr_t set, intptr_t info, void *guid, int index, void *data)
{
    return present() && index == 0;
}

int SetupDiGetDeviceInterfaceDetail(intptr_t set, void *data, unsigned char *detail, int size, int *required, intptr_t info)
{
    int need = 4 + (int)sizeof PATH;
    *required = need;
    if (detail == NULL || size < need)
        return 0;
    memcpy(detail + 4, PATH, sizeof PATH);
    return 1;
}

int SetupDiDestroyDeviceInfoList(intptr_t set) { return 1; }

/* kernel32.dll: a handle is valid only for the meter's path while the meter is present. */
intptr_t CreateFile(const char *name, unsigned access, int share, intptr_t sec, int disp, int flags, int tmpl)
{
    static int count;
    if (!present() || name == NULL || strcmp(name, PATH) != 0)
        return -1;
    return FIRST_HANDLE + (count++ % 64);
}

static void text_reply(const char *text)
{
    reply[2] = (unsigned char)strlen(text);
    memcpy(reply + 3, text, strlen(text));
}

/* Byte 1 of an output report is the command, option bytes follow from byte 2. */
int WriteFile(intptr_t h, const unsigned char *buf, int n, int *written, intptr_t ovl)
{
    unsigned char cmd = buf[1];
    memset(reply, 0, sizeof reply);
    reply[1] = cmd;
    switch (cmd) {
    case 25: memcpy(reply + 2, buf + 2, n - 2); break;
    case 17: text_reply("Stand-in Meters"); break;
    case 18: text_reply("Panel Meter Stand-in"); break;
    case 26: text_reply("022173-01 stand-in"); break;
    case 133:
        if (buf[2] + buf[3] <= 256 && buf[3] <= n - 4)
            memcpy(cal + buf[2], buf + 4, buf[3]);
        break;
    default: reply[1] = (unsigned char)~cmd; break;
    }
    replyReady = 1;
    *written = n;
    return 1;
}

/* Reads complete at once: the reply is copied and the overlapped event is signalled, while
 * ReadFile itself answers as a pending read does. No reply waiting means the wait times out. */
int ReadFile(intptr_t h, unsigned char *buf, int n, int *read, unsigned char *ovl)
{
    if (replyReady) {
        memcpy(buf, reply, n < REPORT ? n : REPORT);
        replyReady = 0;
        memcpy(&signalled, ovl + 2 * sizeof(intptr_t) + 8, sizeof signalled);
    }
    return 0;
}

intptr_t CreateEvent(intptr_t sec, int manual, int initial, const char *name) { return nextEvent++; }
int CloseHandle(intptr_t h) { return 1; }

int WaitForSingleObject(intptr_t ev, int ms)
{
    if (ev != signalled)
        return 258; /* WAIT_TIMEOUT */
    signalled = 0;
    return 0;       /* WAIT_OBJECT_0 */
}

int GetOverlappedResult(intptr_t h, intptr_t ovl, int *n, int wait) { *n = REPORT; return 1; }
int CancelIo(intptr_t h) { return 1; }

/* user32.dll */
intptr_t RegisterDeviceNotification(intptr_t wnd, intptr_t filter, int flags) { return 1; }
int UnregisterDeviceNotification(intptr_t h) { return 1; }

/* The stand-in's own entry point: a copy of the calibration memory that command 133 fills. */
void hidstub_read_cal(unsigned char *out) { memcpy(out, cal, sizeof cal); }
