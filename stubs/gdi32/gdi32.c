/*
 * Stand-in for the Windows GDI text calls (gdi32) and Kernel32's MulDiv that ShapeText makes,
 * for running under Mono, over libgdiplus. EXCreatePackage.dll.config maps gdi32.dll and
 * Kernel32.dll to this library.
 *
 * Fonts are GDI+ fonts sized in pixels. A memory DC holds a monochrome bitmap (one byte per
 * pixel, 0 or 1); TextOut renders the string with GDI+ and thresholds it into that bitmap.
 * Any other DC handle is taken to be the GpGraphics* that Mono's Graphics.GetHdc() returns;
 * BitBlt paints onto it in device coordinates (world transform, page unit and scale reset,
 * then restored). Per-DC state (font, colours, mode, alignment) is kept in a list keyed by
 * the handle. GDI+ drawing cannot read the destination, so a raster op is exact where, for
 * the colour a source bit stands for, it leaves the pixel alone or sets a fixed colour
 * (SRCCOPY; SRCAND and SRCPAINT with black or white). Otherwise the destination is assumed
 * black, or white if the op would give black over black: SRCPAINT with a colour paints that
 * colour (exact over the black that ShapeText's SRCAND pass leaves), as does SRCAND.
 */
#include <math.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef uint16_t WCHAR;
typedef int BOOL;
typedef uint32_t COLORREF;
typedef struct GpGraphics GpGraphics;
typedef struct GpImage GpImage;
typedef struct GpFont GpFont;
typedef struct GpFontFamily GpFontFamily;
typedef struct GpStringFormat GpStringFormat;
typedef struct GpBrush GpBrush;
typedef struct GpMatrix GpMatrix;
typedef struct { float X, Y, Width, Height; } RectF;
typedef struct { int X, Y, Width, Height; } GpRect;
typedef struct { unsigned Width, Height; int Stride; int PixelFormat; void *Scan0; uintptr_t Reserved; } BitmapData;

/* libgdiplus flat API (status 0 = Ok) */
int GdipCreateFontFamilyFromName(const WCHAR *, void *, GpFontFamily **);
int GdipGetGenericFontFamilySansSerif(GpFontFamily **);
int GdipDeleteFontFamily(GpFontFamily *);
int GdipGetEmHeight(const GpFontFamily *, int, uint16_t *);
int GdipGetCellAscent(const GpFontFamily *, int, uint16_t *);
int GdipGetCellDescent(const GpFontFamily *, int, uint16_t *);
int GdipGetLineSpacing(const GpFontFamily *, int, uint16_t *);
int GdipCreateFont(const GpFontFamily *, float, int, int, GpFont **);
int GdipDeleteFont(GpFont *);
int GdipStringFormatGetGenericTypographic(GpStringFormat **);
int GdipCloneStringFormat(const GpStringFormat *, GpStringFormat **);
int GdipGetStringFormatFlags(const GpStringFormat *, int *);
int GdipSetStringFormatFlags(GpStringFormat *, int);
int GdipMeasureString(GpGraphics *, const WCHAR *, int, const GpFont *, const RectF *,
                      const GpStringFormat *, RectF *, int *, int *);
int GdipDrawString(GpGraphics *, const WCHAR *, int, const GpFont *, const RectF *,
                   const GpStringFormat *, const GpBrush *);
int GdipSetTextRenderingHint(GpGraphics *, int);
int GdipCreateBitmapFromScan0(int, int, int, int, uint8_t *, GpImage **);
int GdipGetImageGraphicsContext(GpImage *, GpGraphics **);
int GdipBitmapLockBits(GpImage *, const GpRect *, unsigned, int, BitmapData *);
int GdipBitmapUnlockBits(GpImage *, BitmapData *);
int GdipDisposeImage(GpImage *);
int GdipDeleteGraphics(GpGraphics *);
int GdipGraphicsClear(GpGraphics *, uint32_t);
int GdipCreateSolidFill(uint32_t, GpBrush **);
int GdipDeleteBrush(GpBrush *);
int GdipDrawImageRectI(GpGraphics *, GpImage *, int, int, int, int);
int GdipCreateMatrix(GpMatrix **);
int GdipDeleteMatrix(GpMatrix *);
int GdipGetWorldTransform(GpGraphics *, GpMatrix *);
int GdipSetWorldTransform(GpGraphics *, GpMatrix *);
int GdipResetWorldTransform(GpGraphics *);
int GdipGetPageUnit(GpGraphics *, int *);
int GdipSetPageUnit(GpGraphics *, int);
int GdipGetPageScale(GpGraphics *, float *);
int GdipSetPageScale(GpGraphics *, float);
int GdipGetCompositingMode(GpGraphics *, int *);
int GdipSetCompositingMode(GpGraphics *, int);
int GdipGetInterpolationMode(GpGraphics *, int *);
int GdipGetDC(GpGraphics *, void **);
int GdipReleaseDC(GpGraphics *, void *);
int GdipSetInterpolationMode(GpGraphics *, int);

enum { UnitPixel = 2, PixelFormat32bppARGB = 0x26200A, ImageLockModeRead = 1,
       HintSingleBitPerPixelGridFit = 1, SourceOver = 0, NearestNeighbor = 5,
       FmtMeasureTrailingSpaces = 0x800, FmtNoWrap = 0x1000, FmtNoClip = 0x4000 };
enum { TRANSPARENT = 1, OPAQUE = 2, TA_RIGHT = 2, TA_CENTER = 6, TA_BOTTOM = 8, TA_BASELINE = 24 };
#define CLR_INVALID 0xFFFFFFFFu

typedef struct {
    int32_t lfHeight, lfWidth, lfEscapement, lfOrientation, lfWeight;
    uint8_t lfItalic, lfUnderline, lfStrikeOut, lfCharSet, lfOutPrecision, lfClipPrecision,
            lfQuality, lfPitchAndFamily;
    WCHAR lfFaceName[32];
} LOGFONTW;

typedef struct {
    int32_t tmHeight, tmAscent, tmDescent, tmInternalLeading, tmExternalLeading, tmAveCharWidth,
            tmMaxCharWidth, tmWeight, tmOverhang, tmDigitizedAspectX, tmDigitizedAspectY;
    WCHAR tmFirstChar, tmLastChar, tmDefaultChar, tmBreakChar;
    uint8_t tmItalic, tmUnderlined, tmStruckOut, tmPitchAndFamily, tmCharSet;
} TEXTMETRICW;

typedef struct { int32_t cx, cy; } SIZE;

/* Every font, bitmap and DC is one Obj in a single list; handles are Obj pointers, except for
   a foreign DC (a GpGraphics*), whose handle is its key. */
enum { K_FONT = 1, K_BITMAP, K_MEMDC, K_FOREIGNDC };
typedef struct Obj {
    int kind, stock;
    struct Obj *next;
    /* font */
    GpFont *font; GpFontFamily *family; LOGFONTW lf; int ascent, descent, linegap, em, ave, maxw;
    /* bitmap: bits[y * w + x] is 0 or 1; owner is the memory DC it is selected into */
    int w, h; uint8_t *bits; struct Obj *owner;
    /* DC */
    void *key; struct Obj *selfont, *selbmp; COLORREF text, bk; uint32_t bkmode, align;
} Obj;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Obj *objs, *stock_font, *stock_bitmap;
static GpGraphics *scratch;     /* 1x1 bitmap's graphics, only for measuring */
static GpImage *scratch_img;
static GpStringFormat *format;  /* generic typographic, no wrap, trailing spaces measured */

static Obj *obj_new(int kind)
{
    Obj *o = calloc(1, sizeof *o);
    if (o) { o->kind = kind; o->next = objs; objs = o; }
    return o;
}

static void obj_free(Obj *o)
{
    for (Obj **p = &objs; *p; p = &(*p)->next)
        if (*p == o) { *p = o->next; break; }
    if (o->font) GdipDeleteFont(o->font);
    if (o->family) GdipDeleteFontFamily(o->family);
    free(o->bits);
    free(o);
}

static Obj *obj_find(const void *h, int kind)
{
    for (Obj *o = objs; o; o = o->next)
        if ((kind == K_FOREIGNDC ? o->key : (void *)o) == h && (!kind || o->kind == kind))
            return o;
    return NULL;
}

static BOOL setup(void)
{
    if (!scratch) {
        GpStringFormat *generic;
        int flags;
        if (GdipCreateBitmapFromScan0(1, 1, 0, PixelFormat32bppARGB, NULL, &scratch_img) ||
            GdipGetImageGraphicsContext(scratch_img, &scratch))
            return 0;
        GdipSetTextRenderingHint(scratch, HintSingleBitPerPixelGridFit);
        GdipStringFormatGetGenericTypographic(&generic);
        GdipCloneStringFormat(generic, &format);
        GdipGetStringFormatFlags(format, &flags);
        GdipSetStringFormatFlags(format, flags | FmtMeasureTrailingSpaces | FmtNoWrap | FmtNoClip);
    }
    return 1;
}

static Obj *font_new(const LOGFONTW *lf)
{
    static const char *fallback = "DejaVu Sans";
    WCHAR name[32];
    GpFontFamily *fam = NULL;
    uint16_t emh = 0, asc = 0, desc = 0, line = 0;
    int style = (lf->lfWeight > 550 ? 1 : 0) | (lf->lfItalic ? 2 : 0) |
                (lf->lfUnderline ? 4 : 0) | (lf->lfStrikeOut ? 8 : 0);
    float em;
    Obj *o;

    if (!setup())
        return NULL;
    if (lf->lfFaceName[0])
        GdipCreateFontFamilyFromName(lf->lfFaceName, NULL, &fam);
    if (!fam) {
        int i = 0;
        for (; fallback[i]; i++) name[i] = (WCHAR)fallback[i];
        name[i] = 0;
        if (GdipCreateFontFamilyFromName(name, NULL, &fam))
            GdipGetGenericFontFamilySansSerif(&fam);
    }
    if (!fam)
        return NULL;
    GdipGetEmHeight(fam, style, &emh);
    GdipGetCellAscent(fam, style, &asc);
    GdipGetCellDescent(fam, style, &desc);
    GdipGetLineSpacing(fam, style, &line);
    if (!emh || asc + desc == 0) { emh = 2048; asc = 1638; desc = 410; }
    /* Negative height: character (em) height; positive: cell height; zero: a default. */
    em = lf->lfHeight < 0 ? -(float)lf->lfHeight
       : lf->lfHeight > 0 ? (float)lf->lfHeight * emh / (asc + desc) : 16.0f;
    o = obj_new(K_FONT);
    if (!o || GdipCreateFont(fam, em, style, UnitPixel, &o->font)) {
        if (o) obj_free(o); else GdipDeleteFontFamily(fam);
        return NULL;
    }
    o->family = fam;
    o->lf = *lf;
    o->em = (int)floorf(em + 0.5f);
    o->ascent = (int)floorf(em * asc / emh + 0.5f);
    o->descent = (int)floorf(em * desc / emh + 0.5f);
    o->linegap = (int)floorf(em * line / emh + 0.5f) - o->ascent - o->descent;
    if (o->linegap < 0) o->linegap = 0;
    return o;
}

/* The stock font (16 px, default family) and 1x1 bitmap a new DC starts with. */
static void stock_init(void)
{
    if (!stock_font) {
        LOGFONTW lf;
        memset(&lf, 0, sizeof lf);
        lf.lfHeight = -16;
        lf.lfWeight = 400;
        if ((stock_font = font_new(&lf)) != NULL) stock_font->stock = 1;
    }
    if (!stock_bitmap && (stock_bitmap = obj_new(K_BITMAP)) != NULL) {
        stock_bitmap->stock = 1;
        stock_bitmap->w = stock_bitmap->h = 1;
        stock_bitmap->bits = calloc(1, 1);
    }
}

/* New DCs start as in GDI: black text on white, OPAQUE, TA_LEFT|TA_TOP, the stock font. */
static Obj *dc_new(int kind, void *key)
{
    Obj *o;
    stock_init();
    if (!(o = obj_new(kind)))
        return NULL;
    o->key = key ? key : o;
    o->selfont = stock_font;
    o->selbmp = kind == K_MEMDC ? stock_bitmap : NULL;
    o->text = 0x000000;
    o->bk = 0xFFFFFF;
    o->bkmode = OPAQUE;
    return o;
}

/* The state for hdc: a memory DC of ours, or an entry made on first use for a GpGraphics*.
   At most 16 foreign entries are kept; the oldest is dropped. */
static Obj *dc_get(void *hdc)
{
    Obj *o = obj_find(hdc, K_MEMDC), *last = NULL;
    int n = 0;
    if (o || !hdc || (o = obj_find(hdc, K_FOREIGNDC)) != NULL)
        return o;
    for (Obj *p = objs; p; p = p->next)
        if (p->kind == K_FOREIGNDC) { n++; last = p; }
    if (n >= 16)
        obj_free(last);
    return dc_new(K_FOREIGNDC, hdc);
}

/* A copy of the first n characters without control characters (GDI+ would break lines at
   them; a GDI font draws them as zero-width glyphs). */
static WCHAR *clean(const WCHAR *s, int n, int *len)
{
    WCHAR *c = malloc(sizeof(WCHAR) * (n > 0 ? n + 1 : 1));
    *len = 0;
    for (int i = 0; c && s && i < n; i++)
        if (s[i] >= 0x20) c[(*len)++] = s[i];
    if (c) c[*len] = 0;
    return c;
}

static float measure(Obj *f, const WCHAR *s, int len)
{
    RectF layout = { 0, 0, 0, 0 }, box = { 0, 0, 0, 0 };
    int fitted, lines;
    if (len <= 0 || GdipMeasureString(scratch, s, len, f->font, &layout, format, &box, &fitted, &lines))
        return 0;
    return box.Width;
}

static uint32_t argb(COLORREF c)
{
    return 0xFF000000u | (c & 0xFF) << 16 | (c & 0xFF00) | (c >> 16 & 0xFF);
}

/* Draws a w x h ARGB buffer at device pixel (x, y) of g, alpha-0 pixels leaving g alone.
   libgdiplus refuses drawing on a Graphics whose HDC is out (ObjectBusy), so the HDC is
   handed back for the time of the drawing and taken again afterwards. */
static BOOL draw_device(GpGraphics *g, uint32_t *buf, int x, int y, int w, int h)
{
    GpImage *img = NULL;
    GpMatrix *m = NULL;
    void *hdc;
    int unit = UnitPixel, comp = SourceOver, interp = NearestNeighbor, st;
    int busy = GdipReleaseDC(g, g) == 0;
    float scale = 1;
    if (GdipCreateBitmapFromScan0(w, h, w * 4, PixelFormat32bppARGB, (uint8_t *)buf, &img)) {
        if (busy) GdipGetDC(g, &hdc);
        return 0;
    }
    GdipCreateMatrix(&m);
    GdipGetWorldTransform(g, m);
    GdipGetPageUnit(g, &unit);
    GdipGetPageScale(g, &scale);
    GdipGetCompositingMode(g, &comp);
    GdipGetInterpolationMode(g, &interp);
    GdipResetWorldTransform(g);
    GdipSetPageUnit(g, UnitPixel);
    GdipSetPageScale(g, 1);
    GdipSetCompositingMode(g, SourceOver);
    GdipSetInterpolationMode(g, NearestNeighbor);
    st = GdipDrawImageRectI(g, img, x, y, w, h);
    GdipSetInterpolationMode(g, interp);
    GdipSetCompositingMode(g, comp);
    GdipSetPageScale(g, scale);
    GdipSetPageUnit(g, unit);
    GdipSetWorldTransform(g, m);
    GdipDeleteMatrix(m);
    GdipDisposeImage(img);
    if (busy) GdipGetDC(g, &hdc);
    return st == 0;
}

/* ---- Kernel32 ---- */

int MulDiv(int a, int b, int c)
{
    long long p = (long long)a * b, q;
    if (c == 0)
        return -1;
    q = (llabs(p) + llabs((long long)c) / 2) / llabs((long long)c);  /* half away from zero */
    if ((p < 0) != (c < 0)) q = -q;
    return q > INT32_MAX || q < INT32_MIN ? -1 : (int)q;
}

/* ---- gdi32 ---- */

void *CreateFontIndirect(const LOGFONTW *lf)
{
    void *r;
    pthread_mutex_lock(&lock);
    r = lf ? font_new(lf) : NULL;
    pthread_mutex_unlock(&lock);
    return r;
}

void *CreateCompatibleDC(void *hdc)
{
    void *r;
    (void)hdc;
    pthread_mutex_lock(&lock);
    r = setup() ? dc_new(K_MEMDC, NULL) : NULL;
    pthread_mutex_unlock(&lock);
    return r;
}

void *CreateBitmap(int w, int h, unsigned planes, unsigned bpp, const void *data)
{
    Obj *o = NULL;
    pthread_mutex_lock(&lock);
    if (w == 0 || h == 0) {
        stock_init();
        o = stock_bitmap;
    } else if (w > 0 && h > 0 && planes == 1 && bpp == 1 && (o = obj_new(K_BITMAP)) != NULL) {
        o->w = w;
        o->h = h;
        if (!(o->bits = calloc((size_t)w * h, 1))) { obj_free(o); o = NULL; }
        else if (data) {  /* rows padded to 16 bits, leftmost pixel in the high bit */
            int stride = (w + 15) / 16 * 2;
            for (int y = 0; y < h; y++)
                for (int x = 0; x < w; x++)
                    o->bits[y * w + x] = ((const uint8_t *)data)[y * stride + x / 8] >> (7 - x % 8) & 1;
        }
    }
    pthread_mutex_unlock(&lock);
    return o;
}

void *SelectObject(void *hdc, void *h)
{
    Obj *dc, *o, *prev = NULL;
    pthread_mutex_lock(&lock);
    dc = dc_get(hdc);
    o = h ? obj_find(h, 0) : NULL;
    if (dc && o && o->kind == K_FONT) {
        prev = dc->selfont;
        dc->selfont = o;
    } else if (dc && o && o->kind == K_BITMAP && dc->kind == K_MEMDC &&
               (o->stock || !o->owner || o->owner == dc)) {
        prev = dc->selbmp;
        if (prev) prev->owner = NULL;
        o->owner = o->stock ? NULL : dc;
        dc->selbmp = o;
    }
    pthread_mutex_unlock(&lock);
    return prev;
}

BOOL DeleteObject(void *h)
{
    BOOL r = 0;
    Obj *o;
    pthread_mutex_lock(&lock);
    if ((o = h ? obj_find(h, 0) : NULL) != NULL && (o->kind == K_FONT || o->kind == K_BITMAP)) {
        r = 1;
        for (Obj *d = objs; d; d = d->next)  /* a selected object is not deleted */
            if (d->selfont == o || d->selbmp == o) r = 0;
        if (r && !o->stock) obj_free(o);
    }
    pthread_mutex_unlock(&lock);
    return r;
}

BOOL DeleteDC(void *hdc)
{
    Obj *dc;
    pthread_mutex_lock(&lock);
    if ((dc = obj_find(hdc, K_MEMDC)) != NULL) {
        if (dc->selbmp) dc->selbmp->owner = NULL;
        obj_free(dc);
    }
    pthread_mutex_unlock(&lock);
    return dc != NULL;
}

/* Sets one per-DC value (0 text colour, 1 background colour, 2 background mode, 3 text
   alignment) and returns the previous one, or fail if hdc is unusable. */
static uint32_t set_state(void *hdc, int which, uint32_t v, uint32_t fail)
{
    Obj *dc;
    uint32_t prev = fail;
    pthread_mutex_lock(&lock);
    if ((dc = dc_get(hdc)) != NULL) {
        uint32_t *field[4] = { &dc->text, &dc->bk, &dc->bkmode, &dc->align };
        prev = *field[which];
        *field[which] = v;
    }
    pthread_mutex_unlock(&lock);
    return prev;
}

COLORREF SetTextColor(void *hdc, COLORREF c) { return set_state(hdc, 0, c, CLR_INVALID); }
COLORREF SetBkColor(void *hdc, COLORREF c) { return set_state(hdc, 1, c, CLR_INVALID); }
unsigned SetTextAlign(void *hdc, unsigned mode) { return set_state(hdc, 3, mode, CLR_INVALID); }

int SetBkMode(void *hdc, int mode)
{
    return mode == TRANSPARENT || mode == OPAQUE ? (int)set_state(hdc, 2, (uint32_t)mode, 0) : 0;
}

int GetDeviceCaps(void *hdc, int index)
{
    int r = 0;
    Obj *dc;
    pthread_mutex_lock(&lock);
    if ((dc = dc_get(hdc)) != NULL) {
        switch (index) {
        case 88: case 90: r = 96; break;                          /* LOGPIXELSX, LOGPIXELSY */
        case 12: r = dc->kind == K_MEMDC ? 1 : 32; break;         /* BITSPIXEL */
        case 14: r = 1; break;                                    /* PLANES */
        case 8: r = dc->selbmp ? dc->selbmp->w : 0; break;        /* HORZRES */
        case 10: r = dc->selbmp ? dc->selbmp->h : 0; break;       /* VERTRES */
        }
    }
    pthread_mutex_unlock(&lock);
    return r;
}

BOOL GetTextMetrics(void *hdc, TEXTMETRICW *tm)
{
    Obj *dc, *f = NULL;
    pthread_mutex_lock(&lock);
    if (tm && (dc = dc_get(hdc)) != NULL && (f = dc->selfont) != NULL) {
        if (!f->ave) {  /* average over the Latin letters, maximum over printable ASCII */
            WCHAR s[52];
            for (int i = 0; i < 26; i++) { s[i] = (WCHAR)('a' + i); s[26 + i] = (WCHAR)('A' + i); }
            f->ave = (int)floorf(measure(f, s, 52) / 52 + 0.5f);
            for (WCHAR ch = 0x20; ch < 0x7F; ch++) {
                int w = (int)ceilf(measure(f, &ch, 1));
                if (w > f->maxw) f->maxw = w;
            }
        }
        memset(tm, 0, sizeof *tm);
        tm->tmAscent = f->ascent;
        tm->tmDescent = f->descent;
        tm->tmHeight = f->ascent + f->descent;
        tm->tmInternalLeading = tm->tmHeight - f->em > 0 ? tm->tmHeight - f->em : 0;
        tm->tmExternalLeading = f->linegap;
        tm->tmAveCharWidth = f->ave;
        tm->tmMaxCharWidth = f->maxw;
        tm->tmWeight = f->lf.lfWeight > 550 ? 700 : 400;
        tm->tmOverhang = 0;
        tm->tmDigitizedAspectX = tm->tmDigitizedAspectY = 96;
        tm->tmFirstChar = 0x20;
        tm->tmLastChar = 0xFFFC;
        tm->tmDefaultChar = 0x1F;
        tm->tmBreakChar = 0x20;
        tm->tmItalic = f->lf.lfItalic ? 1 : 0;
        tm->tmUnderlined = f->lf.lfUnderline ? 1 : 0;
        tm->tmStruckOut = f->lf.lfStrikeOut ? 1 : 0;
        tm->tmPitchAndFamily = 0x07;  /* variable pitch, vector, TrueType */
        tm->tmCharSet = f->lf.lfCharSet == 1 ? 0 : f->lf.lfCharSet;  /* DEFAULT_CHARSET -> ANSI */
    }
    pthread_mutex_unlock(&lock);
    return f != NULL;
}

BOOL GetTextExtentPoint32(void *hdc, const WCHAR *str, int n, SIZE *size)
{
    Obj *dc, *f = NULL;
    int len;
    WCHAR *s;
    pthread_mutex_lock(&lock);
    if (size && n >= 0 && (dc = dc_get(hdc)) != NULL && (f = dc->selfont) != NULL &&
        (s = clean(str, n, &len)) != NULL) {
        size->cx = (int)ceilf(measure(f, s, len) - 0.01f);
        size->cy = f->ascent + f->descent;
        free(s);
    } else f = NULL;
    pthread_mutex_unlock(&lock);
    return f != NULL;
}

/* Cell at (x, y) per TA_* alignment, width = text extent, height = ascent + descent. Glyphs are
   rendered white on black into a scratch bitmap with a margin for overhangs (libgdiplus
   antialiases whatever the hint), and a pixel at least half covered is a glyph pixel: it takes
   the text colour; in OPAQUE mode the rest of the cell takes the background colour. On a
   memory DC a colour becomes a bit, 1 when it is nearer white than black. */
BOOL TextOut(void *hdc, int x, int y, const WCHAR *str, int n)
{
    Obj *dc, *f;
    GpImage *img = NULL;
    GpGraphics *g = NULL;
    GpBrush *white = NULL;
    BitmapData bd;
    WCHAR *s = NULL;
    uint32_t *out = NULL;
    BOOL ok = 0;
    int len, w, h, pad, bw, bh;
    pthread_mutex_lock(&lock);
    if (n < 0 || !(dc = dc_get(hdc)) || !(f = dc->selfont) || !(s = clean(str, n, &len)))
        goto done;
    w = (int)ceilf(measure(f, s, len) - 0.01f);
    h = f->ascent + f->descent;
    pad = h;
    bw = w + 2 * pad;
    bh = h + 2 * pad;
    if ((dc->align & TA_CENTER) == TA_CENTER) x -= w / 2;
    else if (dc->align & TA_RIGHT) x -= w;
    if ((dc->align & TA_BASELINE) == TA_BASELINE) y -= f->ascent;
    else if (dc->align & TA_BOTTOM) y -= h;
    if (GdipCreateBitmapFromScan0(bw, bh, 0, PixelFormat32bppARGB, NULL, &img) ||
        GdipGetImageGraphicsContext(img, &g) || GdipCreateSolidFill(0xFFFFFFFF, &white))
        goto done;
    GdipGraphicsClear(g, 0xFF000000);
    GdipSetTextRenderingHint(g, HintSingleBitPerPixelGridFit);
    if (len) {
        RectF at = { (float)pad, (float)pad, 0, 0 };
        GdipDrawString(g, s, len, f->font, &at, format, white);
    }
    GdipDeleteGraphics(g);
    g = NULL;
    if (!(out = calloc((size_t)bw * bh, 4)) ||
        GdipBitmapLockBits(img, NULL, ImageLockModeRead, PixelFormat32bppARGB, &bd))
        goto done;
    for (int j = 0; j < bh; j++) {
        const uint32_t *row = (const uint32_t *)((const uint8_t *)bd.Scan0 + (size_t)j * bd.Stride);
        for (int i = 0; i < bw; i++) {
            int glyph = (row[i] >> 8 & 0xFF) >= 128;
            int cell = i >= pad && i < pad + w && j >= pad && j < pad + h;
            if (glyph) out[j * bw + i] = argb(dc->text);
            else if (cell && dc->bkmode == OPAQUE) out[j * bw + i] = argb(dc->bk);
        }
    }
    GdipBitmapUnlockBits(img, &bd);
    if (dc->kind == K_MEMDC) {
        Obj *b = dc->selbmp;
        for (int j = 0; j < bh; j++)
            for (int i = 0; i < bw; i++) {
                uint32_t c = out[j * bw + i];
                int dx = x - pad + i, dy = y - pad + j;
                if ((c >> 24) && dx >= 0 && dy >= 0 && dx < b->w && dy < b->h)
                    b->bits[dy * b->w + dx] = (c & 0xFF) + (c >> 8 & 0xFF) + (c >> 16 & 0xFF) >= 384;
            }
        ok = 1;
    } else ok = draw_device((GpGraphics *)hdc, out, x - pad, y - pad, bw, bh);
done:
    if (g) GdipDeleteGraphics(g);
    if (img) GdipDisposeImage(img);
    if (white) GdipDeleteBrush(white);
    free(out);
    free(s);
    pthread_mutex_unlock(&lock);
    return ok;
}

/* ROP3 result for source bit s and destination bit d (the default white brush gives P = 1). */
static int rop_bit(int rop, int s, int d)
{
    return (rop >> 16 >> (4 | s << 1 | d)) & 1;
}

static uint32_t rop_color(int rop, uint32_t s, uint32_t d)
{
    uint32_t r = 0;
    for (int i = 0; i < 24; i++)
        r |= (uint32_t)rop_bit(rop, s >> i & 1, d >> i & 1) << i;
    return r;
}

/* Source must be a memory DC. Onto a memory DC the op is done bit by bit; onto a GpGraphics
   a 0 source bit stands for the destination's text colour and a 1 bit for its background
   colour, and each of the two resulting colours is applied as the header describes. */
BOOL BitBlt(void *hdst, int x, int y, int w, int h, void *hsrc, int sx, int sy, int rop)
{
    Obj *src, *dst;
    BOOL ok = 0;
    pthread_mutex_lock(&lock);
    src = obj_find(hsrc, K_MEMDC);
    dst = dc_get(hdst);
    if (src && src->selbmp && dst && w > 0 && h > 0) {
        Obj *sb = src->selbmp, *db = dst->selbmp;
        if (dst->kind == K_MEMDC) {
            for (int j = 0; j < h; j++)
                for (int i = 0; i < w; i++) {
                    int px = sx + i, py = sy + j, dx = x + i, dy = y + j;
                    if (px >= 0 && py >= 0 && px < sb->w && py < sb->h &&
                        dx >= 0 && dy >= 0 && dx < db->w && dy < db->h)
                        db->bits[dy * db->w + dx] =
                            rop_bit(rop, sb->bits[py * sb->w + px], db->bits[dy * db->w + dx]);
                }
            ok = 1;
        } else {
            uint32_t pix[2], *buf = calloc((size_t)w * h, 4);
            for (int b = 0; b < 2; b++) {
                uint32_t c = (b ? dst->bk : dst->text) & 0xFFFFFF;
                uint32_t r0 = rop_color(rop, c, 0), r1 = rop_color(rop, c, 0xFFFFFF);
                /* r0, r1: the results over black and over white */
                pix[b] = r0 == 0 && r1 == 0xFFFFFF ? 0 : argb(r0 ? r0 : r1);
            }
            if (buf) {
                for (int j = 0; j < h; j++)
                    for (int i = 0; i < w; i++) {
                        int px = sx + i, py = sy + j;
                        if (px >= 0 && py >= 0 && px < sb->w && py < sb->h)
                            buf[j * w + i] = pix[sb->bits[py * sb->w + px]];
                    }
                ok = draw_device((GpGraphics *)hdst, buf, x, y, w, h);
                free(buf);
            }
        }
    }
    pthread_mutex_unlock(&lock);
    return ok;
}
