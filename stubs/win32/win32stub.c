/*
 * Stand-in for the Windows monitors (DDC/CI), display adapter, window manager and clock that
 * user32, dxva2, gdi32, kernel32 and advapi32 give on Windows. Mono loads it through the dllmap
 * entries of dllmap.config. The monitors are the screens of the X display (as Mono's Screen.AllScreens
 * sees them), named "Display <n>" like Screen.DeviceName; everything is kept in this process.
 */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>

typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { uint32_t width, height, bpp, freq; } MODE;

typedef struct {
    char devicename[32];
    int16_t spec, driverversion;
    uint16_t size, driverextra;
    uint32_t fields;
    int32_t x, y;
    uint32_t orientation, fixedoutput;
    int16_t color, duplex, yresolution, ttoption, collate;
    char formname[32];
    uint16_t logpixels;
    uint32_t bitsperpel, pelswidth, pelsheight, displayflags, frequency;
    uint32_t icmmethod, icmintent, mediatype, dithertype, reserved1, reserved2, panningwidth, panningheight;
} DEVMODEA;

typedef struct {
    uint32_t cb;
    char name[32], string[128];
    uint32_t stateflags;
    char id[128], key[128];
} DISPLAY_DEVICEA;

#define MAXMON 8
#define MAXMODE 8
#define DM_POSITION 0x20
#define DM_DISPLAYORIENTATION 0x80
#define DM_BITSPERPEL 0x40000
#define DM_PELSWIDTH 0x80000
#define DM_PELSHEIGHT 0x100000
#define DM_DISPLAYFREQUENCY 0x400000

static struct {
    char name[32];
    int x, y, primary, mode, orientation;
    MODE modes[MAXMODE];
    int nmodes;
    uint32_t vcp[256];
} mon[MAXMON];
static int nmon = -1;
static intptr_t foreground;
static uint16_t systemtime[8];

static void addmode(int m, uint32_t w, uint32_t h) {
    for (int i = 0; i < mon[m].nmodes; i++)
        if (mon[m].modes[i].width == w && mon[m].modes[i].height == h) return;
    mon[m].modes[mon[m].nmodes++] = (MODE){w, h, 32, 60};
}

/* The screens of the X display: Xinerama's list where it is active, else the default screen. */
static void init(void) {
    if (nmon >= 0) return;
    int sx[MAXMON] = {0}, sy[MAXMON] = {0}, sw[MAXMON] = {1920}, sh[MAXMON] = {1080};
    nmon = 1;
    void *x11 = dlopen("libX11.so.6", RTLD_LAZY);
    void *(*XOpenDisplay)(const char *) = x11 ? dlsym(x11, "XOpenDisplay") : NULL;
    void *display = XOpenDisplay ? XOpenDisplay(NULL) : NULL;
    if (display) {
        int (*XDefaultScreen)(void *) = dlsym(x11, "XDefaultScreen");
        int (*XDisplayWidth)(void *, int) = dlsym(x11, "XDisplayWidth");
        int (*XDisplayHeight)(void *, int) = dlsym(x11, "XDisplayHeight");
        int screen = XDefaultScreen(display);
        sw[0] = XDisplayWidth(display, screen);
        sh[0] = XDisplayHeight(display, screen);
        void *xin = dlopen("libXinerama.so.1", RTLD_LAZY);
        int (*IsActive)(void *) = xin ? dlsym(xin, "XineramaIsActive") : NULL;
        short *(*Query)(void *, int *) = xin ? (short *(*)(void *, int *))dlsym(xin, "XineramaQueryScreens") : NULL;
        int n = 0;
        short *info = IsActive && Query && IsActive(display) ? Query(display, &n) : NULL;
        for (int i = 0; info && i < n && i < MAXMON; i++) { /* XineramaScreenInfo: int number; short x, y, width, height */
            short *s = (short *)((char *)info + i * 12 + 4);
            sx[i] = s[0]; sy[i] = s[1]; sw[i] = s[2]; sh[i] = s[3];
            nmon = i + 1;
        }
    }
    for (int m = 0; m < nmon; m++) {
        snprintf(mon[m].name, sizeof mon[m].name, "Display %d", m);
        mon[m].x = sx[m]; mon[m].y = sy[m]; mon[m].primary = m == 0;
        addmode(m, sw[m], sh[m]);
        addmode(m, 1920, 1080); addmode(m, 1280, 720); addmode(m, 1024, 768); addmode(m, 800, 600);
        mon[m].vcp[0x10] = 50; mon[m].vcp[0x12] = 50; mon[m].vcp[0xD6] = 1;
    }
}

static int bounds(int m, RECT *r) {
    MODE *md = &mon[m].modes[mon[m].mode];
    int rot = mon[m].orientation & 1;
    r->left = mon[m].x; r->top = mon[m].y;
    r->right = mon[m].x + (rot ? md->height : md->width);
    r->bottom = mon[m].y + (rot ? md->width : md->height);
    return 1;
}

/* A device name as the player passes it: bytes without a terminator, or a C string. */
static int find(const char *name) {
    init();
    if (!name) return 0;
    for (int m = 0; m < nmon; m++)
        if (strncmp(name, mon[m].name, strlen(mon[m].name)) == 0) return m;
    return -1;
}

static int frommonitor(intptr_t h) { init(); int m = (int)(h & 0xff) - 1; return m >= 0 && m < nmon ? m : -1; }

/* ---- user32: monitors and display settings ---- */

typedef int (*MONITORENUMPROC)(intptr_t, intptr_t, RECT *, intptr_t);
int EnumDisplayMonitors(intptr_t hdc, RECT *clip, MONITORENUMPROC proc, intptr_t data) {
    init();
    for (int m = 0; m < nmon; m++) {
        RECT r; bounds(m, &r);
        if (!proc(0x100 + m + 1, hdc, &r, data)) break;
    }
    return 1;
}

int GetMonitorInfo(intptr_t hmonitor, uint32_t *info) {
    int m = frommonitor(hmonitor);
    if (m < 0 || !info) return 0;
    bounds(m, (RECT *)(info + 1));
    bounds(m, (RECT *)(info + 5));
    info[9] = mon[m].primary;
    if (info[0] >= 104) { /* MONITORINFOEXW */
        uint16_t *w = (uint16_t *)(info + 10);
        for (int i = 0; i < 32; i++) w[i] = i < 31 ? (uint16_t)(unsigned char)mon[m].name[i] : 0;
    } else if (info[0] >= 72) {
        memcpy(info + 10, mon[m].name, 32);
    }
    return 1;
}

/* lpDevice NULL lists the adapters; an adapter's name lists its one monitor. */
int EnumDisplayDevices(const uint16_t *device, uint32_t index, DISPLAY_DEVICEA *dd, uint32_t flags) {
    init();
    char name[32] = {0};
    for (int i = 0; device && device[i] && i < 31; i++) name[i] = (char)device[i];
    memset((char *)dd + 4, 0, sizeof *dd - 4);
    if (!device) {
        if ((int)index >= nmon) return 0;
        strcpy(dd->name, mon[index].name);
        strcpy(dd->string, "Stand-in display adapter");
        dd->stateflags = 1 | (mon[index].primary ? 4 : 0);
        snprintf(dd->id, sizeof dd->id, "PCI\\STANDIN_%u", index);
        return 1;
    }
    int m = find(name);
    if (m < 0 || index > 0) return 0;
    snprintf(dd->name, sizeof dd->name, "%s\\Monitor0", mon[m].name);
    strcpy(dd->string, "Stand-in monitor");
    dd->stateflags = 1 | 2;
    snprintf(dd->id, sizeof dd->id, "MONITOR\\STANDIN%d", m);
    return 1;
}

int EnumDisplaySettings(const char *device, int32_t modenum, DEVMODEA *dm) {
    int m = find(device);
    if (m < 0 || !dm) return 0;
    int i = modenum < 0 ? mon[m].mode : modenum;
    if (i >= mon[m].nmodes) return 0;
    MODE *md = &mon[m].modes[i];
    int rot = modenum < 0 && (mon[m].orientation & 1);     /* the list gives each mode as the monitor has it, unrotated */
    memset(dm, 0, sizeof *dm);
    memcpy(dm->devicename, mon[m].name, 32);
    dm->size = sizeof *dm;
    dm->fields = DM_POSITION | DM_DISPLAYORIENTATION | DM_BITSPERPEL | DM_PELSWIDTH | DM_PELSHEIGHT | DM_DISPLAYFREQUENCY;
    dm->x = mon[m].x; dm->y = mon[m].y;
    dm->orientation = modenum < 0 ? mon[m].orientation : 0;
    dm->bitsperpel = md->bpp; dm->frequency = md->freq;
    dm->pelswidth = rot ? md->height : md->width;
    dm->pelsheight = rot ? md->width : md->height;
    return 1;
}

/* Changes mode, orientation and position when the requested mode exists; answers as Windows does (DISP_CHANGE). */
int32_t ChangeDisplaySettingsEx(const char *device, DEVMODEA *dm, intptr_t hwnd, uint32_t flags, intptr_t param) {
    int m = find(device);
    if (m < 0) return -5;                                   /* DISP_CHANGE_BADPARAM */
    if (!dm) return 0;
    uint32_t orientation = dm->fields & DM_DISPLAYORIENTATION ? dm->orientation : (uint32_t)mon[m].orientation;
    int mode = mon[m].mode;
    if (dm->fields & (DM_PELSWIDTH | DM_PELSHEIGHT)) {
        mode = -1;
        for (int i = 0; i < mon[m].nmodes && mode < 0; i++) {
            MODE *md = &mon[m].modes[i];
            /* the size may come in either orientation: the orientation field decides */
            if (((dm->pelswidth == md->width && dm->pelsheight == md->height) || (dm->pelswidth == md->height && dm->pelsheight == md->width)) &&
                (!(dm->fields & DM_BITSPERPEL) || !dm->bitsperpel || dm->bitsperpel == md->bpp) &&
                (!(dm->fields & DM_DISPLAYFREQUENCY) || dm->frequency <= 1 || dm->frequency == md->freq))
                mode = i;
        }
        if (mode < 0) return -2;                            /* DISP_CHANGE_BADMODE */
    }
    if (flags & 2) return 0;                                /* CDS_TEST */
    mon[m].mode = mode;
    mon[m].orientation = orientation;
    if (dm->fields & DM_POSITION) { mon[m].x = dm->x; mon[m].y = dm->y; }
    return 0;                                               /* DISP_CHANGE_SUCCESSFUL */
}

/* ---- user32: windows ---- */

intptr_t SendMessage(intptr_t hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) {
    init();
    if (msg == 0x112 && (wparam & 0xFFF0) == 0xF170)      /* WM_SYSCOMMAND, SC_MONITORPOWER */
        for (int m = 0; m < nmon; m++) mon[m].vcp[0xD6] = lparam == -1 ? 1 : lparam == 1 ? 4 : 5;
    return 0;
}
int ShowWindowAsync(intptr_t hwnd, int cmd) { return 1; }
intptr_t SetForegroundWindow(intptr_t hwnd) { foreground = hwnd; return 1; }
int SetWindowPos(intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, int flags) { return 1; }
intptr_t GetForegroundWindow(void) { return foreground; }
intptr_t GetTopWindow(intptr_t hwnd) { return hwnd ? 0 : foreground; }

/* ---- gdi32 ---- */

int GetDeviceCaps(intptr_t hdc, int index) {
    init();
    RECT r; bounds(0, &r);
    return index == 118 ? r.right - r.left : index == 117 ? r.bottom - r.top : 0;
}

/* ---- dxva2: DDC/CI ---- */

int GetNumberOfPhysicalMonitorsFromHMONITOR(intptr_t hmonitor, uint32_t *count) {
    *count = frommonitor(hmonitor) >= 0;
    return *count == 1;
}

int GetPhysicalMonitorsFromHMONITOR(intptr_t hmonitor, uint32_t size, char *monitors) {
    int m = frommonitor(hmonitor);
    if (m < 0 || size < 1) return 0;
    *(intptr_t *)monitors = 0x200 + m + 1;   /* the description is left as given: Mono sizes it by its own rules */
    return 1;
}

int DestroyPhysicalMonitors(uint32_t size, char *monitors) { return 1; }   /* the handles above hold nothing */

static int physical(intptr_t h) { init(); int m = (int)(h - 0x200) - 1; return m >= 0 && m < nmon ? m : -1; }

int GetVCPFeatureAndVCPFeatureReply(intptr_t h, int code, intptr_t type, uint32_t *current, uint32_t *max) {
    int m = physical(h);
    code &= 0xff;
    if (m < 0 || !(code == 0x10 || code == 0x12 || code == 0xD6)) return 0;
    *current = mon[m].vcp[code];
    *max = code == 0xD6 ? 5 : 100;
    return 1;
}

int SetVCPFeature(intptr_t h, int code, uint32_t value) {
    int m = physical(h);
    code &= 0xff;
    if (m < 0 || !(code == 0x10 || code == 0x12 || code == 0xD6)) return 0;
    mon[m].vcp[code] = value;
    return 1;
}

static const char capabilities[] = "(prot(monitor)type(lcd)model(standin)cmds(01 02 03 0C F3)vcp(10 12 D6(01 04 05))mccs_ver(2.1))";
int GetCapabilitiesStringLength(intptr_t h, uint32_t *length) {
    if (physical(h) < 0) return 0;
    *length = sizeof capabilities;
    return 1;
}
int CapabilitiesRequestAndCapabilitiesReply(intptr_t h, char *text, uint32_t length) {
    if (physical(h) < 0 || length < sizeof capabilities) return 0;
    memcpy(text, capabilities, sizeof capabilities);
    return 1;
}

/* ---- kernel32, advapi32 ---- */

/* Keeps the time it is given; this machine's clock is not touched. */
uint32_t SetSystemTime(const uint16_t *time) { memcpy(systemtime, time, sizeof systemtime); return 1; }

/* TokenElevation (20): elevated when the process runs as root. */
int GetTokenInformation(intptr_t token, int infoclass, uint32_t *info, uint32_t length, uint32_t *returned) {
    if (infoclass != 20 || length < 4) return 0;
    *info = geteuid() == 0;
    *returned = 4;
    return 1;
}
