/*
 * Stand-in for the Windows library gdi32.dll (Mono maps "gdi32" here through
 * TORTERIOBeldeTo.dll.config), for the functions that TORTERIO.BeldeTo's NativeTextRenderer
 * calls: fonts, text extents, text as a path (BeginPath/TextOutW/EndPath/FlattenPath/GetPath),
 * world transform, brushes/pens and PolyPolygon. It draws for real through libgdiplus' flat API.
 *
 * Under Mono, Graphics.GetHdc() hands out the GpGraphics pointer itself as the HDC and marks the
 * Graphics busy; to draw, this stand-in gives the DC back (GdipReleaseDC), paints in device
 * pixels (the Graphics' own transform is set aside, as GDI ignores it) and takes the DC again.
 * Logical units are device pixels (MM_TEXT); only left-aligned text is placed (TA_LEFT with
 * TA_BASELINE or TA_TOP), as the callers set it.
 *
 * Enhanced metafiles (MetaFileDrawing): GetEnhMetaFile keeps the file's bytes; PlayEnhMetaFile
 * draws the file through libgdiplus' EMF player; EnumEnhMetaFile hands each record to the
 * callback, and the records the callback plays (PlayEnhMetaFileRecord) are drawn together, as
 * one metafile, into the enumeration's rectangle.
 */
#include <stdio.h>
#include <unistd.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef int GpStatus;
typedef void GpGraphics, GpPath, GpMatrix, GpFontFamily, GpStringFormat, GpBrush, GpPen, GpFontCollection;
typedef uint16_t WCHAR;
typedef struct { float X, Y; } GpPointF;
typedef struct { int X, Y; } GpPoint;
typedef struct { float X, Y, Width, Height; } GpRectF;
typedef struct { int32_t x, y; } POINT;
typedef struct { int32_t cx, cy; } SIZE;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { float eM11, eM12, eM21, eM22, eDx, eDy; } XFORM;

/* libgdiplus flat API */
GpStatus GdipGetDC(GpGraphics *g, void **hdc);
GpStatus GdipReleaseDC(GpGraphics *g, void *hdc);
GpStatus GdipGetDpiX(GpGraphics *g, float *dpi);
GpStatus GdipGetDpiY(GpGraphics *g, float *dpi);
GpStatus GdipGetWorldTransform(GpGraphics *g, GpMatrix *m);
GpStatus GdipSetWorldTransform(GpGraphics *g, GpMatrix *m);
GpStatus GdipResetWorldTransform(GpGraphics *g);
GpStatus GdipCreateMatrix(GpMatrix **m);
GpStatus GdipCreateMatrix2(float m11, float m12, float m21, float m22, float dx, float dy, GpMatrix **m);
GpStatus GdipDeleteMatrix(GpMatrix *m);
GpStatus GdipCreatePath(int fillMode, GpPath **p);
GpStatus GdipDeletePath(GpPath *p);
GpStatus GdipResetPath(GpPath *p);
GpStatus GdipAddPathString(GpPath *p, const WCHAR *s, int len, const GpFontFamily *f, int style, float emSize, const GpRectF *layout, const GpStringFormat *fmt);
GpStatus GdipAddPathPolygonI(GpPath *p, const GpPoint *pts, int count);
GpStatus GdipFlattenPath(GpPath *p, GpMatrix *m, float flatness);
GpStatus GdipTransformPath(GpPath *p, GpMatrix *m);
GpStatus GdipGetPointCount(GpPath *p, int *count);
GpStatus GdipGetPathPoints(GpPath *p, GpPointF *pts, int count);
GpStatus GdipGetPathTypes(GpPath *p, uint8_t *types, int count);
GpStatus GdipGetPathWorldBounds(GpPath *p, GpRectF *bounds, const GpMatrix *m, const GpPen *pen);
GpStatus GdipCreateFontFamilyFromName(const WCHAR *name, GpFontCollection *c, GpFontFamily **f);
GpStatus GdipGetGenericFontFamilySansSerif(GpFontFamily **f);
GpStatus GdipDeleteFontFamily(GpFontFamily *f);
GpStatus GdipGetCellAscent(const GpFontFamily *f, int style, uint16_t *v);
GpStatus GdipGetCellDescent(const GpFontFamily *f, int style, uint16_t *v);
GpStatus GdipGetEmHeight(const GpFontFamily *f, int style, uint16_t *v);
GpStatus GdipStringFormatGetGenericTypographic(GpStringFormat **fmt);
GpStatus GdipCreateSolidFill(uint32_t argb, GpBrush **b);
GpStatus GdipDeleteBrush(GpBrush *b);
GpStatus GdipCreatePen1(uint32_t argb, float width, int unit, GpPen **p);
GpStatus GdipDeletePen(GpPen *p);
GpStatus GdipCreateMetafileFromFile(const WCHAR *file, void **metafile);
GpStatus GdipDrawImageRectI(GpGraphics *g, void *image, int x, int y, int w, int h);
GpStatus GdipDisposeImage(void *image);
GpStatus GdipFillPath(GpGraphics *g, GpBrush *b, GpPath *p);
GpStatus GdipDrawPath(GpGraphics *g, GpPen *pen, GpPath *p);

#define TA_BASELINE 0x18
#define PT_CLOSEFIGURE 1
#define PT_LINETO 2
#define PT_BEZIERTO 4
#define PT_MOVETO 6

/* GDI objects: handles are small numbers (slot + 1) so they survive the Int32 the callers keep. */
enum { OBJ_NONE, OBJ_FONT, OBJ_BRUSH, OBJ_PEN };
typedef struct {
    int type;
    uint32_t color;          /* brush/pen: COLORREF 0x00BBGGRR */
    WCHAR face[64];
    float height;            /* font: em height in pixels */
    int style;               /* font: GDI+ FontStyle bits */
} GdiObject;
#define MAX_OBJECTS 1024
static GdiObject objects[MAX_OBJECTS];

/* Device-context state, one per HDC. */
typedef struct {
    void *hdc;
    int font, brush, pen;    /* selected handles */
    uint32_t textColor;
    unsigned textAlign;
    int mapMode, graphicsMode, bkMode;
    XFORM xf;
    GpPath *path;
    int recording;
    uint8_t *played;         /* metafile records played by PlayEnhMetaFileRecord */
    size_t playedLen;
} DcState;
#define MAX_DCS 32
static DcState dcs[MAX_DCS];

static DcState *dc(void *hdc)
{
    int free_slot = -1;
    for (int i = 0; i < MAX_DCS; i++) {
        if (dcs[i].hdc == hdc) return &dcs[i];
        if (!dcs[i].hdc && free_slot < 0) free_slot = i;
    }
    if (free_slot < 0) free_slot = 0; /* reuse the oldest slot */
    DcState *s = &dcs[free_slot];
    if (s->path) GdipDeletePath(s->path);
    free(s->played);
    memset(s, 0, sizeof *s);
    s->hdc = hdc;
    s->mapMode = 1;
    s->graphicsMode = 1;
    s->xf.eM11 = s->xf.eM22 = 1;
    return s;
}

static GdiObject *obj(intptr_t h, int type)
{
    if (h < 1 || h > MAX_OBJECTS || objects[h - 1].type != type) return NULL;
    return &objects[h - 1];
}

static intptr_t new_obj(int type)
{
    for (int i = 0; i < MAX_OBJECTS; i++)
        if (objects[i].type == OBJ_NONE) {
            memset(&objects[i], 0, sizeof objects[i]);
            objects[i].type = type;
            return i + 1;
        }
    return 0;
}

static uint32_t argb(uint32_t colorref)
{
    return 0xFF000000u | ((colorref & 0xFF) << 16) | (colorref & 0xFF00) | ((colorref >> 16) & 0xFF);
}

static GpFontFamily *family_of(GdiObject *f)
{
    GpFontFamily *fam = NULL;
    if (!f || GdipCreateFontFamilyFromName(f->face, NULL, &fam) != 0 || !fam)
        GdipGetGenericFontFamilySansSerif(&fam);
    return fam;
}

/* Appends the outline of str to path with its origin (left, baseline or top) at (x, y). */
static void add_text(DcState *s, GpPath *path, int x, int y, const WCHAR *str, int len)
{
    GdiObject *f = obj(s->font, OBJ_FONT);
    float em = f ? f->height : 16;
    int style = f ? f->style : 0;
    GpFontFamily *fam = family_of(f);
    uint16_t ascent = 0, emHeight = 1;
    GdipGetCellAscent(fam, style, &ascent);
    GdipGetEmHeight(fam, style, &emHeight);
    float top = (float)y;
    if ((s->textAlign & TA_BASELINE) == TA_BASELINE)
        top -= em * ascent / (emHeight ? emHeight : 1);
    GpRectF layout = { (float)x, top, 0, 0 };
    GpStringFormat *fmt = NULL;
    GdipStringFormatGetGenericTypographic(&fmt);
    GdipAddPathString(path, str, len, fam, style, em, &layout, fmt);
    GdipDeleteFontFamily(fam);
}

/* Paints path (in logical units) on the Graphics behind hdc, through the DC's world transform. */
static void paint(DcState *s, GpPath *path, uint32_t fill, int withFill, uint32_t outline, int withOutline)
{
    GpGraphics *g = (GpGraphics *)s->hdc;
    GpMatrix *xf = NULL, *saved = NULL;
    GdipCreateMatrix2(s->xf.eM11, s->xf.eM12, s->xf.eM21, s->xf.eM22, s->xf.eDx, s->xf.eDy, &xf);
    GdipTransformPath(path, xf);
    GdipDeleteMatrix(xf);
    if (GdipReleaseDC(g, s->hdc) != 0) return;
    GdipCreateMatrix(&saved);
    GdipGetWorldTransform(g, saved);
    GdipResetWorldTransform(g);
    if (withFill) {
        GpBrush *b = NULL;
        GdipCreateSolidFill(argb(fill), &b);
        GdipFillPath(g, b, path);
        GdipDeleteBrush(b);
    }
    if (withOutline) {
        GpPen *p = NULL;
        GdipCreatePen1(argb(outline), 1, 2 /* UnitPixel */, &p);
        GdipDrawPath(g, p, path);
        GdipDeletePen(p);
    }
    GdipSetWorldTransform(g, saved);
    GdipDeleteMatrix(saved);
    void *again = NULL;
    GdipGetDC(g, &again);
}

int SetBkMode(void *hdc, int mode) { DcState *s = dc(hdc); int o = s->bkMode; s->bkMode = mode; return o ? o : 2; }
int SetMapMode(void *hdc, int mode) { DcState *s = dc(hdc); int o = s->mapMode; s->mapMode = mode; return o; }
int SetGraphicsMode(void *hdc, int mode) { DcState *s = dc(hdc); int o = s->graphicsMode; s->graphicsMode = mode; return o; }
unsigned SetTextAlign(void *hdc, unsigned mode) { DcState *s = dc(hdc); unsigned o = s->textAlign; s->textAlign = mode; return o; }
uint32_t SetTextColor(void *hdc, uint32_t color) { DcState *s = dc(hdc); uint32_t o = s->textColor; s->textColor = color; return o; }

int SetWorldTransform(void *hdc, const XFORM *xf)
{
    if (!xf) return 0;
    dc(hdc)->xf = *xf;
    return 1;
}

int GetDeviceCaps(void *hdc, int index)
{
    if (index != 88 && index != 90) return 0; /* LOGPIXELSX, LOGPIXELSY */
    GpGraphics *g = (GpGraphics *)hdc;
    float dpi = 96;
    if (GdipReleaseDC(g, hdc) == 0) {
        if (index == 88) GdipGetDpiX(g, &dpi); else GdipGetDpiY(g, &dpi);
        void *again = NULL;
        GdipGetDC(g, &again);
    }
    return (int)(dpi + 0.5f);
}

intptr_t CreateFontA(int height, int width, int escapement, int orientation, int weight, unsigned italic,
                     unsigned underline, unsigned strikeOut, int charSet, unsigned outPrecision,
                     unsigned clipPrecision, unsigned quality, unsigned pitchAndFamily, const char *face)
{
    intptr_t h = new_obj(OBJ_FONT);
    if (!h) return 0;
    GdiObject *f = &objects[h - 1];
    f->height = (float)abs(height ? height : 16);
    f->style = (weight >= 700 ? 1 : 0) | (italic ? 2 : 0) | (underline ? 4 : 0) | (strikeOut ? 8 : 0);
    for (int i = 0; face && face[i] && i < 63; i++) f->face[i] = (unsigned char)face[i];
    return h;
}

intptr_t CreateSolidBrush(uint32_t color)
{
    intptr_t h = new_obj(OBJ_BRUSH);
    if (h) objects[h - 1].color = color;
    return h;
}

intptr_t CreatePen(int style, int width, uint32_t color)
{
    intptr_t h = new_obj(OBJ_PEN);
    if (h) objects[h - 1].color = color;
    return h;
}

intptr_t SelectObject(void *hdc, intptr_t h)
{
    DcState *s = dc(hdc);
    intptr_t old = 0;
    if (obj(h, OBJ_FONT)) { old = s->font; s->font = (int)h; }
    else if (obj(h, OBJ_BRUSH)) { old = s->brush; s->brush = (int)h; }
    else if (obj(h, OBJ_PEN)) { old = s->pen; s->pen = (int)h; }
    return old;
}

int DeleteObject(intptr_t h)
{
    if (h < 1 || h > MAX_OBJECTS || objects[h - 1].type == OBJ_NONE) return 0;
    objects[h - 1].type = OBJ_NONE;
    return 1;
}

int GetTextExtentPoint32W(void *hdc, const WCHAR *str, int len, SIZE *size)
{
    DcState *s = dc(hdc);
    GdiObject *f = obj(s->font, OBJ_FONT);
    float em = f ? f->height : 16;
    GpPath *p = NULL;
    GpRectF b = { 0 };
    unsigned align = s->textAlign;
    GdipCreatePath(0, &p);
    s->textAlign = 0;
    add_text(s, p, 0, 0, str, len);
    s->textAlign = align;
    GdipGetPathWorldBounds(p, &b, NULL, NULL);
    GdipDeletePath(p);
    GpFontFamily *fam = family_of(f);
    uint16_t a = 0, d = 0, e = 1;
    GdipGetCellAscent(fam, f ? f->style : 0, &a);
    GdipGetCellDescent(fam, f ? f->style : 0, &d);
    GdipGetEmHeight(fam, f ? f->style : 0, &e);
    GdipDeleteFontFamily(fam);
    size->cx = (int32_t)(b.X + b.Width + 0.5f);
    size->cy = (int32_t)(em * (a + d) / (e ? e : 1) + 0.5f);
    return 1;
}

int TextOutW(void *hdc, int x, int y, const WCHAR *str, int len)
{
    DcState *s = dc(hdc);
    if (s->recording) {
        add_text(s, s->path, x, y, str, len);
        return 1;
    }
    GpPath *p = NULL;
    GdipCreatePath(0, &p);
    add_text(s, p, x, y, str, len);
    paint(s, p, s->textColor, 1, 0, 0);
    GdipDeletePath(p);
    return 1;
}

int BeginPath(void *hdc)
{
    DcState *s = dc(hdc);
    if (s->path) GdipResetPath(s->path); else GdipCreatePath(0, &s->path);
    s->recording = 1;
    return 1;
}

int EndPath(void *hdc) { dc(hdc)->recording = 0; return 1; }

int FlattenPath(void *hdc)
{
    DcState *s = dc(hdc);
    return s->path && GdipFlattenPath(s->path, NULL, 0.25f) == 0;
}

/*
 * GDI+ point types (0 start, 1 line, 3 bezier, 0x80 close) in GDI's (MOVETO, LINETO, BEZIERTO,
 * CLOSEFIGURE). Paths here hold only text, whose glyph contours GDI closes, so the last point of
 * every figure carries CLOSEFIGURE (libgdiplus leaves some contours open).
 */
int GetPath(void *hdc, POINT *points, uint8_t *types, int size)
{
    DcState *s = dc(hdc);
    int count = 0;
    if (!s->path || GdipGetPointCount(s->path, &count) != 0) return -1;
    if (size == 0) return count;
    if (size < count || !points || !types) return -1;
    GpPointF *pf = malloc(sizeof(GpPointF) * (count ? count : 1));
    uint8_t *pt = malloc(count ? count : 1);
    GdipGetPathPoints(s->path, pf, count);
    GdipGetPathTypes(s->path, pt, count);
    for (int i = 0; i < count; i++) {
        points[i].x = (int32_t)(pf[i].X + (pf[i].X < 0 ? -0.5f : 0.5f));
        points[i].y = (int32_t)(pf[i].Y + (pf[i].Y < 0 ? -0.5f : 0.5f));
        int kind = pt[i] & 0x07;
        types[i] = kind == 0 ? PT_MOVETO : kind == 3 ? PT_BEZIERTO : PT_LINETO;
        if ((pt[i] & 0x80) || i == count - 1 || (pt[i + 1] & 0x07) == 0) types[i] |= PT_CLOSEFIGURE;
    }
    free(pf);
    free(pt);
    return count;
}

int PolyPolygon(void *hdc, const POINT *points, const int *counts, int polys)
{
    DcState *s = dc(hdc);
    GpPath *p = NULL;
    GdipCreatePath(0 /* alternate */, &p);
    for (int i = 0, at = 0; i < polys; at += counts[i], i++)
        if (counts[i] > 1) GdipAddPathPolygonI(p, (const GpPoint *)(points + at), counts[i]);
    GdiObject *b = obj(s->brush, OBJ_BRUSH), *pen = obj(s->pen, OBJ_PEN);
    paint(s, p, b ? b->color : 0, b != NULL, pen ? pen->color : 0, pen != NULL);
    GdipDeletePath(p);
    return 1;
}

/* ---- enhanced metafiles ---- */
typedef struct { uint8_t *data; size_t len; } EmfFile;
#define MAX_EMFS 64
#define EMF_BASE 0x4000
static EmfFile emfs[MAX_EMFS];

static EmfFile *emf(intptr_t h)
{
    if (h < EMF_BASE || h >= EMF_BASE + MAX_EMFS || !emfs[h - EMF_BASE].data) return NULL;
    return &emfs[h - EMF_BASE];
}

static uint32_t u32(const uint8_t *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }

intptr_t GetEnhMetaFile(const char *path)
{
    FILE *f = fopen(path, "rb");
    if (!f) return 0;
    fseek(f, 0, SEEK_END);
    long len = ftell(f);
    fseek(f, 0, SEEK_SET);
    for (int i = 0; i < MAX_EMFS; i++)
        if (!emfs[i].data) {
            emfs[i].data = malloc(len > 0 ? len : 1);
            emfs[i].len = fread(emfs[i].data, 1, len, f);
            fclose(f);
            if (emfs[i].len < 88 || u32(emfs[i].data) != 1) { free(emfs[i].data); emfs[i].data = NULL; return 0; }
            return EMF_BASE + i;
        }
    fclose(f);
    return 0;
}
intptr_t GetEnhMetaFileA(const char *path) { return GetEnhMetaFile(path); }

int DeleteEnhMetaFile(intptr_t h)
{
    EmfFile *e = emf(h);
    if (!e) return 0;
    free(e->data);
    e->data = NULL;
    return 1;
}

unsigned GetEnhMetaFileHeader(intptr_t h, unsigned size, void *header)
{
    EmfFile *e = emf(h);
    if (!e) return 0;
    unsigned n = u32(e->data + 4);
    if (!header) return n;
    if (size < n) n = size;
    memcpy(header, e->data, n);
    return n;
}

/* Draws EMF bytes on the Graphics behind hdc, in device pixels, into rect. */
static int draw_emf(void *hdc, const uint8_t *data, size_t len, const RECT *r)
{
    char tmp[] = "/tmp/gdi32standin_XXXXXX";
    int fd = mkstemp(tmp);
    if (fd < 0) return 0;
    int ok = write(fd, data, len) == (ssize_t)len;
    close(fd);
    WCHAR wpath[64];
    for (size_t i = 0; i <= strlen(tmp); i++) wpath[i] = (unsigned char)tmp[i];
    void *mf = NULL;
    if (ok && GdipCreateMetafileFromFile(wpath, &mf) == 0 && mf) {
        GpGraphics *g = (GpGraphics *)hdc;
        if (GdipReleaseDC(g, hdc) == 0) {
            GpMatrix *saved = NULL;
            GdipCreateMatrix(&saved);
            GdipGetWorldTransform(g, saved);
            GdipResetWorldTransform(g);
            GdipDrawImageRectI(g, mf, r->left, r->top, r->right - r->left, r->bottom - r->top);
            GdipSetWorldTransform(g, saved);
            GdipDeleteMatrix(saved);
            void *again = NULL;
            GdipGetDC(g, &again);
        } else ok = 0;
        GdipDisposeImage(mf);
    } else ok = 0;
    unlink(tmp);
    return ok;
}

int PlayEnhMetaFile(void *hdc, intptr_t h, const RECT *r)
{
    EmfFile *e = emf(h);
    return e && r && draw_emf(hdc, e->data, e->len, r);
}

int PlayEnhMetaFileRecord(void *hdc, void *handles, const uint8_t *record, unsigned nHandles)
{
    DcState *s = dc(hdc);
    uint32_t size = u32(record + 4);
    uint8_t *grown = realloc(s->played, s->playedLen + size);
    if (!grown) return 0;
    s->played = grown;
    memcpy(s->played + s->playedLen, record, size);
    s->playedLen += size;
    return 1;
}

typedef int (*EnhMetaFileProc)(void *hdc, void *handles, const uint8_t *record, int nHandles, void *data);

int EnumEnhMetaFile(void *hdc, intptr_t h, EnhMetaFileProc proc, void *data, const RECT *r)
{
    EmfFile *e = emf(h);
    if (!e || !proc) return 0;
    DcState *s = dc(hdc);
    s->playedLen = 0;
    int nHandles = e->data[56] | e->data[57] << 8; /* ENHMETAHEADER.nHandles */
    void **table = calloc(nHandles > 0 ? nHandles : 1, sizeof(void *));
    int ok = 1;
    for (size_t at = 0; at + 8 <= e->len; ) {
        uint32_t size = u32(e->data + at + 4);
        if (size < 8 || at + size > e->len) break;
        if (!proc(hdc, table, e->data + at, nHandles, data)) { ok = 0; break; }
        if (u32(e->data + at) == 14) break; /* EMR_EOF */
        at += size;
    }
    free(table);
    s = dc(hdc);
    if (r && s->playedLen >= 88 && u32(s->played) == 1) {
        /* the header's byte and record counts follow the records actually played */
        uint32_t n = (uint32_t)s->playedLen, records = 0;
        for (size_t at = 0; at + 8 <= s->playedLen; at += u32(s->played + at + 4), records++)
            if (u32(s->played + at + 4) < 8) break;
        memcpy(s->played + 48, &n, 4);
        memcpy(s->played + 52, &records, 4);
        ok = draw_emf(hdc, s->played, s->playedLen, r) && ok;
    }
    s->playedLen = 0;
    return ok;
}
