/*
 * Stand-in for the macOS frameworks that src/dortaTor/CG.vb and OSXHelpers.vb call by their paths
 * (CoreFoundation, CoreGraphics, ImageIO, IOKit, IOSurface). It is not Apple's code: a small C
 * library written from those callers, with macOS's own layouts (CGRect of doubles, CFRange of two
 * 64-bit CFIndex), that works on the X display (Xvfb here). install.sh builds it and links it at
 * each framework path.
 *
 * - one display, the X screen; the window list is the mapped, named top-level X windows;
 * - a display stream reads frames from the X screen (XGetImage) into a BGRA surface and hands them
 *   to the block from CFRunLoopRunInMode, one a call and about 30 a second;
 * - ImageIO encodes public.jpeg with libturbojpeg and public.png with libpng;
 * - a dictionary made with no key callbacks matches its keys by pointer and retains nothing, as
 *   CoreFoundation's does; with callbacks it compares keys by their text and retains both.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <png.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <turbojpeg.h>
#include <unistd.h>

enum { T_STRING = 1, T_DATA, T_DICT, T_ARRAY, T_NUMBER, T_STATIC, T_STREAM, T_SURFACE, T_IMAGE, T_PROVIDER, T_DEST };
enum { STATUS_COMPLETE = 0, STATUS_STOPPED = 3 };

typedef struct { double x, y, width, height; } Rect;
typedef struct { int64_t location, length; } Range;

typedef struct { int type; int refs; } Obj;
typedef struct { Obj o; int len; uint16_t *chars; } Str;
typedef struct { Obj o; size_t len, cap; uint8_t *bytes; } Data;
typedef struct { Obj o; int n, cap; const void *keyCallBacks, *valueCallBacks, **keys, **values; } Dict;
typedef struct { Obj o; int n; const void **items; } Array;
typedef struct { Obj o; double value; } Number;
typedef struct { Obj o; size_t width, height, bytesPerRow; uint8_t *base; } Surface;
typedef struct { Obj o; const uint8_t *data; } Provider;
typedef struct { Obj o; int width, height, bytesPerRow; Provider *provider; } Image;
typedef struct { Obj o; Data *data; int png; Image *image; double quality; } Dest;
typedef struct Block {
    void *isa;
    int flags, reserved;
    void (*invoke)(struct Block *, int status, uint64_t displayTime, void *surface, void *update);
    size_t *descriptor;
} Block;
typedef struct { Obj o; int x, y, cursor, started, stopPending, stopped; double next; Block *block; Surface *surface; } Stream;
typedef struct { Stream *sources[8]; int n; } RunLoop;

static Obj booleanFalse = { T_STATIC, 1 << 30 }, bundle = { T_STATIC, 1 << 30 }, colorSpace = { T_STATIC, 1 << 30 };
const void *kCFBooleanFalse = &booleanFalse;
/* Only their addresses matter here: a dictionary given them compares and retains its keys or values. */
const char kCFTypeDictionaryKeyCallBacks[48], kCFCopyStringDictionaryKeyCallBacks[48], kCFTypeDictionaryValueCallBacks[40];
static __thread RunLoop runLoop;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *display;
static int screenWidth, screenHeight;
static uint32_t assertions;

static void *make(int type, size_t size) {
    Obj *o = calloc(1, size);
    o->type = type;
    o->refs = 1;
    return o;
}

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

const void *CFRetain(const void *p) {
    if (p) __sync_fetch_and_add(&((Obj *)p)->refs, 1);
    return p;
}

void *CFRelease(const void *p) {
    Obj *o = (Obj *)p;
    if (!o || o->type == T_STATIC || __sync_sub_and_fetch(&o->refs, 1) > 0) return NULL;
    switch (o->type) {
    case T_STRING: free(((Str *)o)->chars); break;
    case T_DATA: free(((Data *)o)->bytes); break;
    case T_DICT:
        for (int i = 0; i < ((Dict *)o)->n; i++) {
            if (((Dict *)o)->keyCallBacks) CFRelease(((Dict *)o)->keys[i]);
            if (((Dict *)o)->valueCallBacks) CFRelease(((Dict *)o)->values[i]);
        }
        free(((Dict *)o)->keys);
        free(((Dict *)o)->values);
        break;
    case T_ARRAY:
        for (int i = 0; i < ((Array *)o)->n; i++) CFRelease(((Array *)o)->items[i]);
        free(((Array *)o)->items);
        break;
    case T_SURFACE: free(((Surface *)o)->base); break;
    case T_IMAGE: CFRelease(((Image *)o)->provider); break;
    case T_DEST:
        CFRelease(((Dest *)o)->data);
        CFRelease(((Dest *)o)->image);
        break;
    case T_STREAM:
        free(((Stream *)o)->block);
        CFRelease(((Stream *)o)->surface);
        break;
    }
    free(o);
    return NULL;
}

/* CFString: UTF-16 units */

void *CFStringCreateWithCharacters(void *allocator, const uint16_t *chars, int count) {
    Str *s = make(T_STRING, sizeof(Str));
    s->len = count;
    s->chars = malloc(count * 2 + 2);
    memcpy(s->chars, chars, count * 2);
    return s;
}

static Str *string(const char *text) {
    uint16_t chars[256];
    int n = 0;
    for (; text[n] && n < 256; n++) chars[n] = (unsigned char)text[n];
    return CFStringCreateWithCharacters(NULL, chars, n);
}

int CFStringGetLength(Str *s) { return s->len; }

void CFStringGetCharacters(Str *s, Range range, uint16_t *buffer) {
    memcpy(buffer, s->chars + range.location, range.length * 2);
}

static int equalText(const Str *s, const char *text) {
    if (!s || s->o.type != T_STRING || (int)strlen(text) != s->len) return 0;
    for (int i = 0; i < s->len; i++)
        if (s->chars[i] != (unsigned char)text[i]) return 0;
    return 1;
}

static int equalKeys(const Dict *d, const Obj *a, const Obj *b) {
    if (a == b) return 1;
    if (!d->keyCallBacks) return 0;
    if (a->type != T_STRING || b->type != T_STRING) return 0;
    const Str *x = (const Str *)a, *y = (const Str *)b;
    return x->len == y->len && memcmp(x->chars, y->chars, x->len * 2) == 0;
}

/* CFData */

void *CFDataCreateMutable(void *allocator, uint32_t capacity) { return make(T_DATA, sizeof(Data)); }
uint32_t CFDataGetLength(Data *d) { return d->len; }
uint8_t *CFDataGetMutableBytePtr(Data *d) { return d->bytes; }

static void append(Data *d, const void *bytes, size_t n) {
    if (d->len + n > d->cap) {
        d->cap = (d->len + n) * 2;
        d->bytes = realloc(d->bytes, d->cap);
    }
    memcpy(d->bytes + d->len, bytes, n);
    d->len += n;
}

/* CFDictionary: with no key callbacks keys are compared by pointer, else by their text; keys and
 * values are retained only when their callbacks are given */

void *CFDictionaryCreateMutable(void *allocator, long capacity, const void *keyCallBacks, const void *valueCallBacks) {
    Dict *d = make(T_DICT, sizeof(Dict));
    d->keyCallBacks = keyCallBacks;
    d->valueCallBacks = valueCallBacks;
    return d;
}

static Dict *typeDictionary(void) {
    return CFDictionaryCreateMutable(NULL, 0, kCFTypeDictionaryKeyCallBacks, kCFTypeDictionaryValueCallBacks);
}

const void *CFDictionaryGetValue(Dict *d, const void *key) {
    for (int i = 0; i < d->n; i++)
        if (equalKeys(d, d->keys[i], key)) return d->values[i];
    return NULL;
}

void CFDictionarySetValue(Dict *d, const void *key, const void *value) {
    if (d->valueCallBacks) CFRetain(value);
    for (int i = 0; i < d->n; i++)
        if (equalKeys(d, d->keys[i], key)) {
            if (d->valueCallBacks) CFRelease(d->values[i]);
            d->values[i] = value;
            return;
        }
    if (d->n == d->cap) {
        d->cap = d->cap * 2 + 4;
        d->keys = realloc(d->keys, d->cap * sizeof(void *));
        d->values = realloc(d->values, d->cap * sizeof(void *));
    }
    d->keys[d->n] = d->keyCallBacks ? CFRetain(key) : key;
    d->values[d->n++] = value;
}

static void setOwned(Dict *d, const char *key, void *value) {
    Str *k = string(key);
    CFDictionarySetValue(d, k, value);
    CFRelease(k);
    CFRelease(value);
}

/* The frameworks look a key up by a constant of their own, which a dictionary that matches by
 * pointer never holds. */
static const void *lookup(Dict *d, const char *key) {
    if (!d) return NULL;
    Str *k = string(key);
    const void *value = CFDictionaryGetValue(d, k);
    CFRelease(k);
    return value;
}

/* CFNumber: kCFNumberSInt32Type 3, kCFNumberFloatType 12 */

void *CFNumberCreate(void *allocator, int type, const void *value) {
    Number *n = make(T_NUMBER, sizeof(Number));
    n->value = type == 12 ? *(const float *)value : *(const int32_t *)value;
    return n;
}

int CFNumberGetValue(Number *n, int type, void *value) {
    if (type == 12) *(float *)value = (float)n->value;
    else *(int32_t *)value = (int32_t)n->value;
    return 1;
}

static void *number(float value) { return CFNumberCreate(NULL, 12, &value); }

static double numberOf(Dict *d, const char *key, double otherwise) {
    const Number *n = lookup(d, key);
    return n && n->o.type == T_NUMBER ? n->value : otherwise;
}

/* CFArray */

int CFArrayGetCount(Array *a) { return a->n; }
const void *CFArrayGetValueAtIndex(Array *a, int i) { return a->items[i]; }

/* CFBundle: only the dictionary callback names are looked up */

void *CFBundleGetBundleWithIdentifier(void *identifier) { return &bundle; }

const void *CFBundleGetDataPointerForName(void *b, Str *name) {
    if (equalText(name, "kCFCopyStringDictionaryKeyCallBacks")) return kCFCopyStringDictionaryKeyCallBacks;
    if (equalText(name, "kCFTypeDictionaryValueCallBacks")) return kCFTypeDictionaryValueCallBacks;
    return NULL;
}

/* The X display, opened once; every X call is made under lock */

static int ignoreErrors(Display *d, XErrorEvent *e) { return 0; }

static int openDisplay(void) {
    if (!display && (display = XOpenDisplay(NULL))) {
        screenWidth = DisplayWidth(display, DefaultScreen(display));
        screenHeight = DisplayHeight(display, DefaultScreen(display));
    }
    return display != NULL;
}

/* Displays: the X screen is display 1 */

int CGMainDisplayID(void) { return 1; }

static int displays(uint32_t max, uint32_t *ids, uint32_t *count) {
    pthread_mutex_lock(&lock);
    int ok = openDisplay();
    pthread_mutex_unlock(&lock);
    if (!ok) return 1000; /* kCGErrorFailure */
    *count = max > 0;
    if (max > 0) ids[0] = 1;
    return 0;
}

int CGGetActiveDisplayList(uint32_t max, uint32_t *ids, uint32_t *count) { return displays(max, ids, count); }

Rect CGDisplayBounds(int id) {
    Rect r = { 0, 0, 0, 0 };
    pthread_mutex_lock(&lock);
    if (openDisplay()) {
        r.width = screenWidth;
        r.height = screenHeight;
    }
    pthread_mutex_unlock(&lock);
    return r;
}

int CGGetDisplaysWithRect(Rect rect, uint32_t max, uint32_t *ids, uint32_t *count) {
    int err = displays(max, ids, count);
    if (!err && (rect.x >= screenWidth || rect.y >= screenHeight || rect.x + rect.width <= 0 || rect.y + rect.height <= 0))
        *count = 0;
    return err;
}

void *CGRectCreateDictionaryRepresentation(Rect r) {
    Dict *d = typeDictionary();
    setOwned(d, "X", number(r.x));
    setOwned(d, "Y", number(r.y));
    setOwned(d, "Width", number(r.width));
    setOwned(d, "Height", number(r.height));
    return d;
}

int CGRectMakeWithDictionaryRepresentation(Dict *d, Rect *r) {
    if (!lookup(d, "X") || !lookup(d, "Y") || !lookup(d, "Width") || !lookup(d, "Height")) return 0;
    r->x = numberOf(d, "X", 0);
    r->y = numberOf(d, "Y", 0);
    r->width = numberOf(d, "Width", 0);
    r->height = numberOf(d, "Height", 0);
    return 1;
}

/* Window list: each mapped top-level X window that has a name */

void *CGWindowListCopyWindowInfo(int option, uint32_t relativeToWindow) {
    Array *list = make(T_ARRAY, sizeof(Array));
    Window root, parent, *children = NULL, child;
    unsigned int n = 0;
    pthread_mutex_lock(&lock);
    if (openDisplay()) {
        XErrorHandler previous = XSetErrorHandler(ignoreErrors);
        root = DefaultRootWindow(display);
        XQueryTree(display, root, &root, &parent, &children, &n);
        list->items = calloc(n + 1, sizeof(void *));
        for (unsigned int i = 0; i < n; i++) {
            XWindowAttributes a;
            char *name = NULL;
            int x, y;
            if (!XGetWindowAttributes(display, children[i], &a) || a.map_state != IsViewable) continue;
            if (!XFetchName(display, children[i], &name) || !name || !*name) {
                if (name) XFree(name);
                continue;
            }
            XTranslateCoordinates(display, children[i], root, 0, 0, &x, &y, &child);
            Dict *d = typeDictionary();
            int32_t id = (int32_t)children[i];
            Rect bounds = { x, y, a.width, a.height };
            setOwned(d, "kCGWindowNumber", CFNumberCreate(NULL, 3, &id));
            setOwned(d, "kCGWindowOwnerName", string(name));
            setOwned(d, "kCGWindowBounds", CGRectCreateDictionaryRepresentation(bounds));
            list->items[list->n++] = d;
            XFree(name);
        }
        if (children) XFree(children);
        XSync(display, False);
        XSetErrorHandler(previous);
    }
    pthread_mutex_unlock(&lock);
    return list;
}

/* Images */

void *CGColorSpaceCreateDeviceRGB(void) { return &colorSpace; }
void CGColorSpaceRelease(void *space) {}

void *CGDataProviderCreateWithData(void *info, const void *data, size_t size, void *release) {
    Provider *p = make(T_PROVIDER, sizeof(Provider));
    p->data = data;
    return p;
}

void CGDataProviderRelease(void *provider) { CFRelease(provider); }

void *CGImageCreate(int width, int height, int bitsPerComponent, int bitsPerPixel, int bytesPerRow, void *space,
                    uint32_t bitmapInfo, Provider *provider, float *decode, int interpolate, int intent) {
    Image *img = make(T_IMAGE, sizeof(Image));
    img->width = width;
    img->height = height;
    img->bytesPerRow = bytesPerRow;
    img->provider = (Provider *)CFRetain(provider);
    return img;
}

void CGImageRelease(void *image) { CFRelease(image); }

/* ImageIO: the destination encodes its image into its CFData when finalized */

void *CGImageDestinationCreateWithData(Data *data, Str *type, size_t count, void *options) {
    int png = equalText(type, "public.png");
    if (!png && !equalText(type, "public.jpeg")) return NULL;
    Dest *d = make(T_DEST, sizeof(Dest));
    d->data = (Data *)CFRetain(data);
    d->png = png;
    d->quality = 1.0;
    return d;
}

void CGImageDestinationAddImage(Dest *d, Image *image, Dict *properties) {
    CFRelease(d->image);
    d->image = (Image *)CFRetain(image);
    d->quality = numberOf(properties, "kCGImageDestinationLossyCompressionQuality", d->quality);
}

static void writePNG(png_structp png, png_bytep bytes, png_size_t n) { append(png_get_io_ptr(png), bytes, n); }
static void flushPNG(png_structp png) {}

static int encodePNG(Dest *d) {
    Image *img = d->image;
    png_structp png = png_create_write_struct(PNG_LIBPNG_VER_STRING, NULL, NULL, NULL);
    png_infop info = png_create_info_struct(png);
    if (setjmp(png_jmpbuf(png))) {
        png_destroy_write_struct(&png, &info);
        return 0;
    }
    png_set_write_fn(png, d->data, writePNG, flushPNG);
    png_set_IHDR(png, info, img->width, img->height, 8, PNG_COLOR_TYPE_RGB, PNG_INTERLACE_NONE,
                 PNG_COMPRESSION_TYPE_DEFAULT, PNG_FILTER_TYPE_DEFAULT);
    png_write_info(png, info);
    png_set_bgr(png);
    png_set_filler(png, 0, PNG_FILLER_AFTER);
    for (int y = 0; y < img->height; y++)
        png_write_row(png, (png_bytep)img->provider->data + (size_t)y * img->bytesPerRow);
    png_write_end(png, info);
    png_destroy_write_struct(&png, &info);
    return 1;
}

static int encodeJPEG(Dest *d) {
    Image *img = d->image;
    unsigned char *jpeg = NULL;
    unsigned long size = 0;
    int quality = (int)(d->quality * 100 + 0.5);
    quality = quality < 1 ? 1 : quality > 100 ? 100 : quality;
    tjhandle h = tjInitCompress();
    int err = tjCompress2(h, img->provider->data, img->width, img->bytesPerRow, img->height, TJPF_BGRA, &jpeg, &size,
                          TJSAMP_420, quality, 0);
    if (!err) append(d->data, jpeg, size);
    tjFree(jpeg);
    tjDestroy(h);
    return !err;
}

int CGImageDestinationFinalize(Dest *d) {
    if (!d->image || d->image->width <= 0 || d->image->height <= 0) return 0;
    return d->png ? encodePNG(d) : encodeJPEG(d);
}

/* IOSurface: a plain BGRA buffer */

int IOSurfaceLock(Surface *s, uint32_t options, void *seed) { return 0; }
int IOSurfaceUnlock(Surface *s, uint32_t options, void *seed) { return 0; }
void *IOSurfaceGetBaseAddress(Surface *s) { return s->base; }
size_t IOSurfaceGetBytesPerRow(Surface *s) { return s->bytesPerRow; }
size_t IOSurfaceGetWidth(Surface *s) { return s->width; }
size_t IOSurfaceGetHeight(Surface *s) { return s->height; }

/* IOKit */

int IOPMAssertionCreateWithName(void *type, uint32_t level, void *name, uint32_t *id) {
    *id = __sync_add_and_fetch(&assertions, 1);
    return 0;
}

/* Display stream */

void *CGDisplayStreamCreate(uint32_t id, size_t width, size_t height, int format, Dict *properties, Block *block) {
    Stream *s = make(T_STREAM, sizeof(Stream));
    Rect source = { 0, 0, width, height };
    CGRectMakeWithDictionaryRepresentation((Dict *)lookup(properties, "kCGDisplayStreamSourceRect"), &source);
    s->x = (int)source.x;
    s->y = (int)source.y;
    s->cursor = lookup(properties, "kCGDisplayStreamShowCursor") != kCFBooleanFalse;
    s->block = malloc(block->descriptor[1]);
    memcpy(s->block, block, block->descriptor[1]);
    s->surface = make(T_SURFACE, sizeof(Surface));
    s->surface->width = width;
    s->surface->height = height;
    s->surface->bytesPerRow = width * 4;
    s->surface->base = calloc(height ? height : 1, width * 4 + 4);
    return s;
}

void *CGDisplayStreamGetRunLoopSource(Stream *s) { return s; }

int CGDisplayStreamStart(Stream *s) {
    s->started = 1;
    return 0;
}

int CGDisplayStreamStop(Stream *s) {
    pthread_mutex_lock(&lock);
    s->stopPending = 1;
    pthread_mutex_unlock(&lock);
    return 0;
}

static void drawCursor(Surface *f, int cx, int cy) {
    for (int r = 0; r < 12; r++)
        for (int c = 0; c <= r / 2; c++) {
            int x = cx + c, y = cy + r;
            if (x < 0 || y < 0 || x >= (int)f->width || y >= (int)f->height) continue;
            uint32_t color = (c == 0 || c == r / 2 || r == 11) ? 0xFF000000 : 0xFFFFFFFF;
            memcpy(f->base + (size_t)y * f->bytesPerRow + x * 4, &color, 4);
        }
}

/* Reads the source rectangle of the X screen into the stream's surface (called under lock). */
static void readFrame(Stream *s) {
    Surface *f = s->surface;
    memset(f->base, 0, f->height * f->bytesPerRow);
    int x0 = s->x < 0 ? 0 : s->x, y0 = s->y < 0 ? 0 : s->y;
    int x1 = s->x + (int)f->width, y1 = s->y + (int)f->height;
    x1 = x1 > screenWidth ? screenWidth : x1;
    y1 = y1 > screenHeight ? screenHeight : y1;
    Window root = DefaultRootWindow(display), w;
    if (x1 > x0 && y1 > y0) {
        XImage *img = XGetImage(display, root, x0, y0, x1 - x0, y1 - y0, AllPlanes, ZPixmap);
        if (img) {
            for (int y = 0; y < y1 - y0; y++) {
                uint8_t *row = f->base + (size_t)(y + y0 - s->y) * f->bytesPerRow + (x0 - s->x) * 4;
                for (int x = 0; x < x1 - x0; x++) {
                    uint32_t pixel = 0xFF000000 | XGetPixel(img, x, y);
                    memcpy(row + x * 4, &pixel, 4);
                }
            }
            XDestroyImage(img);
        }
    }
    int rx, ry, wx, wy;
    unsigned int mask;
    if (s->cursor && XQueryPointer(display, root, &root, &w, &rx, &ry, &wx, &wy, &mask))
        drawCursor(f, rx - s->x, ry - s->y);
}

/* CFRunLoop: one loop a thread; its sources are display streams */

void *CFRunLoopGetCurrent(void) { return &runLoop; }

void CFRunLoopAddSource(RunLoop *rl, Stream *s, void *mode) {
    if (rl->n < 8) rl->sources[rl->n++] = s;
}

void CFRunLoopRemoveSource(RunLoop *rl, Stream *s, void *mode) {
    for (int i = 0; i < rl->n; i++)
        if (rl->sources[i] == s) rl->sources[i] = rl->sources[--rl->n];
}

/* Returns 1 finished, 3 timed out, 4 a source handled. */
int CFRunLoopRunInMode(void *mode, double seconds, int returnAfterSourceHandled) {
    double end = now() + seconds;
    for (;;) {
        if (runLoop.n == 0) return 1;
        for (int i = 0; i < runLoop.n; i++) {
            Stream *s = runLoop.sources[i];
            int status = -1;
            pthread_mutex_lock(&lock);
            if (s->stopPending && !s->stopped) {
                s->stopped = 1;
                status = STATUS_STOPPED;
            } else if (s->started && !s->stopped && now() >= s->next && openDisplay()) {
                s->next = now() + 1.0 / 30;
                readFrame(s);
                status = STATUS_COMPLETE;
            }
            pthread_mutex_unlock(&lock);
            if (status >= 0) {
                s->block->invoke(s->block, status, (uint64_t)(now() * 1e9), status == STATUS_COMPLETE ? s->surface : NULL, NULL);
                if (returnAfterSourceHandled) return 4;
            }
        }
        if (now() >= end) return 3;
        usleep(5000);
    }
}
