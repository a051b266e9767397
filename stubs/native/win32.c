/* STAND-IN for the few Windows system calls the program makes, which this machine lacks:
 * user32 GetDC and ReleaseDC, gdi32 GetDeviceCaps and kernel32 MulDiv (the DPI class), and ole32
 * CoCreateInstance (the probe for Media Foundation's AAC encoder).
 * GetDeviceCaps answers the X screen's dots per inch (96 without a display); CoCreateInstance
 * makes a bare COM object (IUnknown only) for the AAC encoder's CLSID and no other. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define LOGPIXELSX 88
#define LOGPIXELSY 90
#define S_OK 0
#define E_NOINTERFACE ((int32_t)0x80004002)
#define E_POINTER ((int32_t)0x80004003)
#define REGDB_E_CLASSNOTREG ((int32_t)0x80040154)

typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

static const GUID CLSID_AACMFTEncoder = {0x93AF0C51, 0x2275, 0x45D2, {0xA3, 0x5B, 0xF2, 0xBA, 0x21, 0xCA, 0xED, 0x00}};
static const GUID IID_IUnknown = {0x00000000, 0x0000, 0x0000, {0xC0, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x46}};

int GetDC(int hwnd) {
    return 1; /* the whole screen */
}

int ReleaseDC(int hwnd, int hdc) {
    return 1; /* the screen's context holds nothing to free */
}

/* Dots per inch from the X display's size in pixels and millimetres. */
static int screen_dpi(int vertical) {
    void *x11 = dlopen("libX11.so.6", RTLD_LAZY);
    if (!x11) return 96;
    void *(*open_display)(const char *) = (void *(*)(const char *))dlsym(x11, "XOpenDisplay");
    int (*default_screen)(void *) = (int (*)(void *))dlsym(x11, "XDefaultScreen");
    int (*pixels)(void *, int) = (int (*)(void *, int))dlsym(x11, vertical ? "XDisplayHeight" : "XDisplayWidth");
    int (*mm)(void *, int) = (int (*)(void *, int))dlsym(x11, vertical ? "XDisplayHeightMM" : "XDisplayWidthMM");
    int (*close_display)(void *) = (int (*)(void *))dlsym(x11, "XCloseDisplay");
    void *display = open_display && getenv("DISPLAY") ? open_display(NULL) : NULL;
    int dpi = 96;
    if (display) {
        int screen = default_screen(display);
        int size_mm = mm(display, screen);
        if (size_mm > 0) dpi = (int)(pixels(display, screen) * 25.4 / size_mm + 0.5);
        close_display(display);
    }
    return dpi;
}

int GetDeviceCaps(int hdc, int index) {
    if (index == LOGPIXELSX) return screen_dpi(0);
    if (index == LOGPIXELSY) return screen_dpi(1);
    return 0;
}

/* a * b / c with a 64-bit intermediate, rounded half away from zero; -1 for c = 0 or overflow. */
int MulDiv(int a, int b, int c) {
    if (c == 0) return -1;
    int64_t product = (int64_t)a * b;
    if (c < 0) { product = -product; c = -c; }
    int64_t result = product >= 0 ? (product + c / 2) / c : (product - c / 2) / c;
    if (result > INT32_MAX || result < -INT32_MAX) return -1;
    return (int)result;
}

typedef struct ComObject ComObject;
typedef struct {
    int32_t (*QueryInterface)(ComObject *, const GUID *, void **);
    uint32_t (*AddRef)(ComObject *);
    uint32_t (*Release)(ComObject *);
} IUnknownVtbl;
struct ComObject { const IUnknownVtbl *vtbl; uint32_t refs; };

static uint32_t add_ref(ComObject *o) { return ++o->refs; }

static uint32_t release(ComObject *o) {
    uint32_t refs = --o->refs;
    if (refs == 0) free(o);
    return refs;
}

static int32_t query_interface(ComObject *o, const GUID *iid, void **out) {
    if (!out) return E_POINTER;
    if (memcmp(iid, &IID_IUnknown, sizeof(GUID)) != 0) { *out = NULL; return E_NOINTERFACE; }
    add_ref(o);
    *out = o;
    return S_OK;
}

static const IUnknownVtbl unknown_vtbl = {query_interface, add_ref, release};

int32_t CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out) {
    if (!out) return E_POINTER;
    *out = NULL;
    if (memcmp(clsid, &CLSID_AACMFTEncoder, sizeof(GUID)) != 0) return REGDB_E_CLASSNOTREG;
    ComObject *o = calloc(1, sizeof *o);
    o->vtbl = &unknown_vtbl;
    o->refs = 1;
    int32_t hr = query_interface(o, iid, out);
    release(o);
    return hr;
}
