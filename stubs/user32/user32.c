/* Stand-in for the display calls of Windows' user32.dll, for running Display_Settings under
 * Mono where no user32.dll exists. It is not the Windows library: it plays a machine whose
 * adapters, monitors and modes come from a plain text layout file named by the environment
 * variable USER32_LAYOUT (see stubs/sample-layout.txt for the format). Only the calls that
 * src/WinAPI.vb declares are exported, with Windows' ANSI structure layouts, flag values and
 * results (Mono looks up the names with the A suffix). Changes live in this process only; the
 * layout is read again when USER32_LAYOUT names another file. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define DM_POSITION 0x20
#define DM_BITSPERPEL 0x40000
#define DM_PELSWIDTH 0x80000
#define DM_PELSHEIGHT 0x100000
#define DM_DISPLAYFREQUENCY 0x400000
#define CDS_SET_PRIMARY 0x10
#define CDS_NORESET 0x10000000
#define DISP_CHANGE_SUCCESSFUL 0
#define DISP_CHANGE_BADMODE -2
#define DISP_CHANGE_BADPARAM -5
#define ENUM_CURRENT_SETTINGS -1
#define ENUM_REGISTRY_SETTINGS -2
#define MAX_DEVICES 16
#define MAX_MODES 64

typedef struct {
    int cb;
    char DeviceName[32];
    char DeviceString[128];
    int StateFlags;
    char DeviceID[128];
    char DeviceKey[128];
} DISPLAY_DEVICEA;

typedef struct {
    char dmDeviceName[32];
    short dmSpecVersion, dmDriverVersion, dmSize, dmDriverExtra;
    int dmFields;
    int x, y;
    int dmDisplayOrientation, dmDisplayFixedOutput;
    short dmColor, dmDuplex, dmYResolution, dmTTOption, dmCollate;
    char dmFormName[32];
    short dmLogPixels;
    int dmBitsPerPel, dmPelsWidth, dmPelsHeight, dmDisplayFlags, dmDisplayFrequency;
    int dmRest[8];
} DEVMODEA;

typedef struct { int w, h, bpp, hz, x, y; } Setting;

typedef struct {
    char name[32], adapter[128], monitor[128];
    int mirror, attached, primary, reg_primary;
    Setting cur, reg;              /* what the desktop shows, and what is staged in the registry */
    int nmodes;
    Setting modes[MAX_MODES];
} Device;

static Device devs[MAX_DEVICES];
static int ndevs;
static char loaded[4096];

static void copy(char *to, const char *from, size_t size) {
    while (*from == ' ') from++;
    snprintf(to, size, "%s", from);
    for (size_t n = strlen(to); n > 0 && (to[n - 1] == ' ' || to[n - 1] == '\n' || to[n - 1] == '\r'); n--) to[n - 1] = 0;
}

static void load(void) {
    const char *path = getenv("USER32_LAYOUT");
    if (!path) path = "";
    if (*loaded && strcmp(path, loaded) == 0) return;
    snprintf(loaded, sizeof loaded, "%s", path);
    ndevs = 0;
    FILE *f = fopen(path, "r");
    if (!f) { fprintf(stderr, "user32 stand-in: can't read the layout file USER32_LAYOUT='%s'\n", path); return; }
    char line[512];
    Device *d = NULL;
    Setting s;
    while (fgets(line, sizeof line, f)) {
        if (strncmp(line, "adapter ", 8) == 0 && ndevs < MAX_DEVICES) {
            d = &devs[ndevs++];
            memset(d, 0, sizeof *d);
            char *field[4] = {line + 8, "", "", ""};
            for (int i = 1; i < 4 && (field[i] = strchr(field[i - 1], '|')); i++) *field[i]++ = 0;
            for (int i = 1; i < 4; i++) if (!field[i]) field[i] = "";
            copy(d->name, field[0], sizeof d->name);
            copy(d->adapter, field[1], sizeof d->adapter);
            copy(d->monitor, field[2], sizeof d->monitor);
            d->mirror = strstr(field[3], "mirror") != NULL;
            d->attached = strstr(field[3], "attached") != NULL;
            d->primary = d->reg_primary = strstr(field[3], "primary") != NULL;
        } else if (d && sscanf(line, "at %d %d", &d->cur.x, &d->cur.y) == 2) {
            d->reg.x = d->cur.x;
            d->reg.y = d->cur.y;
        } else if (d && sscanf(line, "current %d %d %d %d", &d->cur.w, &d->cur.h, &d->cur.bpp, &d->cur.hz) == 4) {
            d->reg = d->cur;
        } else if (d && d->nmodes < MAX_MODES && sscanf(line, "mode %d %d %d %d", &s.w, &s.h, &s.bpp, &s.hz) == 4) {
            d->modes[d->nmodes++] = s;
        }
    }
    fclose(f);
}

/* A null name is the primary display, as in Windows. */
static Device *find(const char *name) {
    load();
    for (int i = 0; i < ndevs; i++)
        if (name ? strcmp(devs[i].name, name) == 0 : devs[i].primary) return &devs[i];
    return NULL;
}

static void apply(void) {
    for (int i = 0; i < ndevs; i++) {
        devs[i].cur = devs[i].reg;
        devs[i].attached = devs[i].reg.w > 0 && devs[i].reg.h > 0;
        devs[i].primary = devs[i].reg_primary;
    }
}

int EnumDisplayDevicesA(const char *device, int index, DISPLAY_DEVICEA *dd, int flags) {
    (void)flags;
    load();
    Device *d = device ? find(device) : (index >= 0 && index < ndevs ? &devs[index] : NULL);
    if (!d || (device && (index != 0 || !*d->monitor))) return 0;
    memset(dd->DeviceName, 0, sizeof *dd - sizeof dd->cb);
    if (device) {
        snprintf(dd->DeviceName, sizeof dd->DeviceName, "%s\\Monitor0", d->name);
        snprintf(dd->DeviceString, sizeof dd->DeviceString, "%s", d->monitor);
        dd->StateFlags = d->attached ? 3 : 0;               /* active, attached */
    } else {
        snprintf(dd->DeviceName, sizeof dd->DeviceName, "%s", d->name);
        snprintf(dd->DeviceString, sizeof dd->DeviceString, "%s", d->adapter);
        dd->StateFlags = (d->attached ? 1 : 0) | (d->primary ? 4 : 0) | (d->mirror ? 8 : 0);
    }
    return 1;
}

int EnumDisplaySettingsA(const char *device, int mode, DEVMODEA *dm) {
    Device *d = find(device);
    Setting s;
    if (!d) return 0;
    if (mode == ENUM_CURRENT_SETTINGS) {
        if (!d->attached) return 0;
        s = d->cur;
    } else if (mode == ENUM_REGISTRY_SETTINGS) {
        s = d->reg;
    } else if (mode >= 0 && mode < d->nmodes) {
        s = d->modes[mode];
        s.x = d->cur.x;
        s.y = d->cur.y;
    } else {
        return 0;
    }
    snprintf(dm->dmDeviceName, sizeof dm->dmDeviceName, "%s", d->adapter);
    dm->dmFields = DM_POSITION | DM_BITSPERPEL | DM_PELSWIDTH | DM_PELSHEIGHT | DM_DISPLAYFREQUENCY;
    dm->dmPelsWidth = s.w;
    dm->dmPelsHeight = s.h;
    dm->dmBitsPerPel = s.bpp;
    dm->dmDisplayFrequency = s.hz;
    dm->x = s.x;
    dm->y = s.y;
    return 1;
}

/* Puts the fields that dmFields names into the device's registry settings; width and height 0
 * detach it. Without CDS_NORESET, or with no device and no mode, every staged change is applied. */
int ChangeDisplaySettingsExA(const char *device, DEVMODEA *dm, void *hwnd, int flags, void *lparam) {
    (void)hwnd; (void)lparam;
    load();
    if (!device && !dm) { apply(); return DISP_CHANGE_SUCCESSFUL; }
    Device *d = find(device);
    if (!d) return DISP_CHANGE_BADPARAM;
    if (dm) {
        Setting s = d->reg;
        if (dm->dmFields & DM_PELSWIDTH) s.w = dm->dmPelsWidth;
        if (dm->dmFields & DM_PELSHEIGHT) s.h = dm->dmPelsHeight;
        if (dm->dmFields & DM_BITSPERPEL) s.bpp = dm->dmBitsPerPel;
        if (dm->dmFields & DM_DISPLAYFREQUENCY) s.hz = dm->dmDisplayFrequency;
        if (dm->dmFields & DM_POSITION) { s.x = dm->x; s.y = dm->y; }
        if (s.w != 0 || s.h != 0) {
            int offered = 0;
            for (int i = 0; i < d->nmodes; i++)
                offered |= d->modes[i].w == s.w && d->modes[i].h == s.h && d->modes[i].bpp == s.bpp && d->modes[i].hz == s.hz;
            if (!offered) return DISP_CHANGE_BADMODE;
        }
        d->reg = s;
        if (flags & CDS_SET_PRIMARY) {
            for (int i = 0; i < ndevs; i++) devs[i].reg_primary = 0;
            d->reg_primary = 1;
        }
    }
    if (!(flags & CDS_NORESET)) apply();
    return DISP_CHANGE_SUCCESSFUL;
}
