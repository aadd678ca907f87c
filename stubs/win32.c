/* Stand-in for the parts of Windows' gdi32, user32 and kernel32 that EmfBox.vb and Module1.vb
 * call, for Mono on Linux. Only those functions are exported, under their Win32 names.
 *  - Recording DCs (CreateEnhMetaFileA .. CloseEnhMetaFile) write the EMF records of [MS-EMF].
 *    An HENHMETAFILE is a libgdiplus GpMetafile* made from the recorded bytes; the bytes are
 *    kept here, and those of a metafile that System.Drawing loaded are read out of libgdiplus.
 *  - Playing a metafile into a System.Drawing HDC (a GpGraphics*) draws its records with
 *    libgdiplus; played into a recording DC, the records join the recording.
 *  - Device DCs (a GpGraphics* from Graphics.GetHdc) build GDI paths and measure text.
 *  - user32: window DCs on the X window, client rectangles, and a clipboard that offers the
 *    EMF on the X CLIPBOARD selection as image/x-emf. kernel32: lstrlenA, RtlMoveMemory.
 * Handles are 32-bit: the Mono start (monohost.c) keeps the heap under 2 GiB. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <math.h>
#include <stddef.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>

typedef unsigned int UI;
typedef uint8_t BYTE;
typedef struct { float X, Y; } PF;
typedef struct { float x, y, w, h; } RF;
typedef struct { int l, t, r, b; } RC;

/* ---- libgdiplus (flat API; no headers ship with the Debian package) ---- */
typedef int St;
St GdipCreateFromHDC(void *, void **);
St GdipDeleteGraphics(void *);
St GdipGetDpiX(void *, float *);
St GdipGetDpiY(void *, float *);
St GdipSaveGraphics(void *, UI *);
St GdipRestoreGraphics(void *, UI);
St GdipCreateMatrix2(float, float, float, float, float, float, void **);
St GdipDeleteMatrix(void *);
St GdipSetWorldTransform(void *, void *);
St GdipMultiplyWorldTransform(void *, void *, int);
St GdipTranslateWorldTransform(void *, float, float, int);
St GdipRotateWorldTransform(void *, float, int);
St GdipCreatePen1(UI, float, int, void **);
St GdipDeletePen(void *);
St GdipSetPenDashStyle(void *, int);
St GdipSetPenLineJoin(void *, int);
St GdipSetPenLineCap197819(void *, int, int, int);
St GdipSetPenMiterLimit(void *, float);
St GdipCreateSolidFill(UI, void **);
St GdipCreateHatchBrush(int, UI, UI, void **);
St GdipCreateTexture(void *, int, void **);
St GdipDeleteBrush(void *);
St GdipCreatePath(int, void **);
St GdipCreatePath2(const PF *, const BYTE *, int, int, void **);
St GdipDeletePath(void *);
St GdipDrawPath(void *, void *, void *);
St GdipFillPath(void *, void *, void *);
St GdipFillRectangle(void *, void *, float, float, float, float);
St GdipGetPointCount(void *, int *);
St GdipGetPathPoints(void *, PF *, int);
St GdipGetPathTypes(void *, BYTE *, int);
St GdipAddPathString(void *, const uint16_t *, int, void *, int, float, const RF *, void *);
St GdipSetClipPath(void *, void *, int);
St GdipResetClip(void *);
St GdipCreateFontFamilyFromName(const uint16_t *, void *, void **);
St GdipGetGenericFontFamilySansSerif(void **);
St GdipDeleteFontFamily(void *);
St GdipCreateFont(void *, float, int, int, void **);
St GdipDeleteFont(void *);
St GdipGetLogFontA(void *, void *, void *);
St GdipGetEmHeight(void *, int, uint16_t *);
St GdipGetCellAscent(void *, int, uint16_t *);
St GdipGetCellDescent(void *, int, uint16_t *);
St GdipGetLineSpacing(void *, int, uint16_t *);
St GdipStringFormatGetGenericTypographic(void **);
St GdipCloneStringFormat(void *, void **);
St GdipSetStringFormatFlags(void *, int);
St GdipDeleteStringFormat(void *);
St GdipDrawString(void *, const uint16_t *, int, void *, const RF *, void *, void *);
St GdipMeasureString(void *, const uint16_t *, int, void *, const RF *, void *, RF *, int *, int *);
St GdipCreateBitmapFromScan0(int, int, int, int, BYTE *, void **);
St GdipGetImageGraphicsContext(void *, void **);
St GdipGetImageWidth(void *, UI *);
St GdipGetImageHeight(void *, UI *);
St GdipBitmapLockBits(void *, const int *, UI, int, void *);
St GdipBitmapUnlockBits(void *, void *);
St GdipCloneImage(void *, void **);
St GdipSetPixelOffsetMode(void *, int);
St GdipDisposeImage(void *);
St GdipDrawImageRectRect(void *, void *, float, float, float, float, float, float, float, float,
                         int, void *, void *, void *);
St GdipCreateMetafileFromFile(const uint16_t *, void **);
St GdipGetMetafileHeaderFromMetafile(void *, void *);
St GdipCreateFromXDrawable_linux(Drawable, Display *, void **);

#define ARGB32 0x26200A
/* BitmapData; libgdiplus fills fields of its own after the public ones */
typedef struct { UI w, h; int stride, fmt; void *scan0; uintptr_t res; BYTE priv[256]; } BmpData;

/* ---- handles ---- */
#define H2P(h) ((void *)(uintptr_t)(UI)(h))
#define P2H(p) ((int)(UI)(uintptr_t)(p))

enum { O_PEN = 1, O_BRUSH = 2, O_FONT = 6, O_BITMAP = 7, O_DC = 100 };
enum { DC_REC = 1, DC_MEM, DC_DEV };

typedef struct { int32_t h, w, esc, ori, weight; BYTE it, ul, so, cs, op, cp, q, pf; uint16_t face[32]; } LFW;
typedef struct { int32_t h, w, esc, ori, weight; BYTE it, ul, so, cs, op, cp, q, pf; char face[32]; } LFA;

struct DC;
typedef struct Obj {
    int type, stock;
    int style, width, ext; UI color; int hatch;  /* pen and brush */
    int pw, ph; UI *pix;                          /* pattern brush pixels (ARGB) */
    LFW lf;                                       /* font */
    struct DC *mdc; int mi;                       /* index in the recording DC that holds it */
} Obj;

typedef struct { int n, cap; PF *p; BYTE *t; } Path;

typedef struct { Obj *pen, *brush, *font; UI tc, bc; int bkm, rop, pfm, ta, sbm; float miter; PF cp;
                 float xf[6]; UI gstate; int mm; PF we, wo, ve, vo; } DcState;

typedef struct DC {
    int kind; int key;              /* key: the HDC value for device DCs */
    DcState s;
    Path path; int inpath;
    /* recording */
    BYTE *buf; size_t len, cap; int nrec; RC frame, bnd; int hasbnd;
    Obj **slot; int nslot;
    uint16_t *desc; int ndesc;
    /* memory DC */
    void *bmp;
    /* playing into a Graphics */
    void *g; UI g0; float base[6]; DcState stack[32]; int sp; Obj **tab; int ntab;
} DC;
typedef struct { int type; DC dc; } DcBox;   /* an own DC handle */

static pthread_mutex_t lock = PTHREAD_RECURSIVE_MUTEX_INITIALIZER_NP;
static void **reg; static int nreg, capreg;          /* own handles */
static DC **devs; static int ndev;                     /* device DC state by HDC */
typedef struct { void *gp; BYTE *b; int n; } Emf;      /* bytes of each metafile made here */
static Emf *emfs; static int nemf;
static void init_stock(void);
static Obj *stock;   /* on the heap, so that their handles fit in 32 bits */

static void reg_add(void *p) {
    if (nreg == capreg) { capreg = capreg ? capreg * 2 : 64; reg = realloc(reg, capreg * sizeof *reg); }
    reg[nreg++] = p;
}
static int reg_has(void *p) { for (int i = 0; i < nreg; i++) if (reg[i] == p) return 1; return 0; }
static void reg_del(void *p) { for (int i = 0; i < nreg; i++) if (reg[i] == p) { reg[i] = reg[--nreg]; return; } }

static Obj *obj_of(int h) {
    void *p = H2P(h);
    init_stock();
    for (int i = 0; i < 20; i++) if (p == &stock[i]) return &stock[i];
    if (p && reg_has(p) && ((Obj *)p)->type != O_DC) return p;
    return NULL;
}
static Obj *new_obj(int type) { Obj *o = calloc(1, sizeof *o); o->type = type; o->stock = -1; reg_add(o); return o; }

static void init_stock(void) {
    if (stock) return;
    stock = calloc(20, sizeof *stock);
    static const struct { int type, style; UI color; } t[20] = {
        {O_BRUSH, 0, 0xFFFFFF}, {O_BRUSH, 0, 0xC0C0C0}, {O_BRUSH, 0, 0x808080}, {O_BRUSH, 0, 0x404040},
        {O_BRUSH, 0, 0}, {O_BRUSH, 1, 0}, {O_PEN, 0, 0xFFFFFF}, {O_PEN, 0, 0}, {O_PEN, 5, 0}, {0, 0, 0},
        {O_FONT}, {O_FONT}, {O_FONT}, {O_FONT}, {O_FONT}, {0}, {O_FONT}, {O_FONT}, {O_BRUSH, 0, 0}, {O_PEN, 0, 0}};
    for (int i = 0; i < 20; i++) {
        Obj *o = &stock[i]; o->type = t[i].type; o->stock = i; o->style = t[i].style; o->color = t[i].color;
        o->lf.h = -12; o->lf.weight = 400;
        const char *f = "DejaVu Sans"; for (int k = 0; f[k]; k++) o->lf.face[k] = f[k];
    }
    stock[9].type = O_BITMAP;  /* the default 1x1 bitmap of a memory DC */
}

static void state_init(DcState *s) {
    init_stock();
    memset(s, 0, sizeof *s);
    s->pen = &stock[7]; s->brush = &stock[0]; s->font = &stock[13];
    s->bc = 0xFFFFFF; s->bkm = 2; s->rop = 13; s->pfm = 1; s->miter = 10; s->sbm = 1;
    s->xf[0] = s->xf[3] = 1; s->mm = 1; s->we.X = s->we.Y = s->ve.X = s->ve.Y = 1;
}
static DC *new_dc(int kind) { DC *d = calloc(1, sizeof *d); d->kind = kind; state_init(&d->s); return d; }

/* An HDC that is not one of ours is a System.Drawing GpGraphics*: its state lives here. */
static DC *dc_of(int h) {
    void *p = H2P(h);
    if (!h) return NULL;
    if (reg_has(p) && ((Obj *)p)->type == O_DC) return &((DcBox *)p)->dc;
    for (int i = 0; i < ndev; i++) if (devs[i]->key == h) return devs[i];
    DC *d = new_dc(DC_DEV); d->key = h;
    devs = realloc(devs, (ndev + 1) * sizeof *devs); devs[ndev++] = d;
    return d;
}
static int own_dc(int kind, DC **out) {
    DcBox *box = calloc(1, sizeof *box); box->type = O_DC;
    DC *d = &box->dc; d->kind = kind; state_init(&d->s);
    reg_add(box); *out = d; return P2H(box);
}

/* ---- text helpers ---- */
static int utf8_to_16(const char *s, int n, uint16_t *out) {
    int k = 0;
    for (int i = 0; i < n && s[i];) {
        UI c = (BYTE)s[i], len = c < 0x80 ? 1 : c < 0xE0 ? 2 : c < 0xF0 ? 3 : 4;
        if (len > 1) { c &= 0x3F >> (len - 1); for (UI j = 1; j < len && i + j < (UI)n; j++) c = (c << 6) | (s[i + j] & 0x3F); }
        i += len;
        if (c >= 0x10000) { c -= 0x10000; out[k++] = 0xD800 | (c >> 10); out[k++] = 0xDC00 | (c & 0x3FF); }
        else out[k++] = c;
    }
    out[k] = 0; return k;
}
static uint16_t *u16(const char *s, int n, int *len) {
    if (n < 0) n = s ? strlen(s) : 0;
    uint16_t *w = malloc((n + 1) * 2 * sizeof *w); *len = utf8_to_16(s ? s : "", n, w); return w;
}

/* ---- colours, pens, brushes, fonts for libgdiplus ---- */
static UI argb(UI cr) { return 0xFF000000u | ((cr & 0xFF) << 16) | (cr & 0xFF00) | ((cr >> 16) & 0xFF); }

static void *gp_pen(DC *d) {
    Obj *o = d->s.pen; int st = o->style & 0xF;
    if (st == 5) return NULL;   /* PS_NULL */
    void *pen; float w = o->width > 1 ? o->width : 1;
    GdipCreatePen1(argb(o->color), w, 0, &pen);
    if (st >= 1 && st <= 4) GdipSetPenDashStyle(pen, st);
    if (o->ext && (o->style & 0x10000)) {
        static const int cap[3] = {2, 1, 0}, join[3] = {2, 1, 0};
        int c = cap[((o->style >> 8) & 0xF) % 3], j = join[((o->style >> 12) & 0xF) % 3];
        GdipSetPenLineCap197819(pen, c, c, 0); GdipSetPenLineJoin(pen, j);
        GdipSetPenMiterLimit(pen, d->s.miter);
    }
    return pen;
}
static void *gp_brush(DC *d, void **img) {
    Obj *o = d->s.brush; void *b = NULL; *img = NULL;
    if (!o || o->style == 1) return NULL;
    if (o->style == 2) GdipCreateHatchBrush(o->hatch % 6, argb(o->color), d->s.bkm == 2 ? argb(d->s.bc) : 0, &b);
    else if (o->style == 3 && o->pix) {
        GdipCreateBitmapFromScan0(o->pw, o->ph, o->pw * 4, ARGB32, (BYTE *)o->pix, img);
        GdipCreateTexture(*img, 0, &b);
    } else GdipCreateSolidFill(argb(o->color), &b);
    return b;
}
static void *gp_family(const uint16_t *face) {
    void *f = NULL;
    if (!face[0] || GdipCreateFontFamilyFromName(face, NULL, &f) != 0) GdipGetGenericFontFamilySansSerif(&f);
    return f;
}
static int lf_style(const LFW *lf) { return (lf->weight >= 600) | (lf->it ? 2 : 0) | (lf->ul ? 4 : 0) | (lf->so ? 8 : 0); }

typedef struct { void *fam, *font; float em, asc, desc, line; int style; } Fnt;
static void fnt_open(Obj *o, Fnt *f) {
    LFW *lf = &o->lf; uint16_t emh = 1, a = 1, ds = 0, ls = 1;
    f->fam = gp_family(lf->face); f->style = lf_style(lf);
    GdipGetEmHeight(f->fam, f->style, &emh); GdipGetCellAscent(f->fam, f->style, &a);
    GdipGetCellDescent(f->fam, f->style, &ds); GdipGetLineSpacing(f->fam, f->style, &ls);
    float h = lf->h < 0 ? -lf->h : lf->h ? lf->h * (float)emh / (a + ds) : 16;
    f->em = h; f->asc = h * a / emh; f->desc = h * ds / emh; f->line = h * ls / emh;
    GdipCreateFont(f->fam, h, f->style, 2, &f->font);
}
static void fnt_close(Fnt *f) { GdipDeleteFont(f->font); GdipDeleteFontFamily(f->fam); }

static void *scratch(void) {   /* a Graphics on a 1x1 bitmap, for measuring */
    static void *g;
    if (!g) { void *b; GdipCreateBitmapFromScan0(1, 1, 4, ARGB32, NULL, &b); GdipGetImageGraphicsContext(b, &g); }
    return g;
}
static void *typo_format(void) {
    static void *sf;
    if (!sf) { void *t; GdipStringFormatGetGenericTypographic(&t); GdipCloneStringFormat(t, &sf);
               GdipSetStringFormatFlags(sf, 0x1000 | 0x4000 | 0x800); }
    return sf;
}
static float text_width(void *g, Fnt *f, const uint16_t *w, int n) {
    RF lay = {0, 0, 0, 0}, box = {0};
    if (n <= 0) return 0;
    GdipMeasureString(g ? g : scratch(), w, n, f->font, &lay, typo_format(), &box, NULL, NULL);
    return box.w;
}

/* ---- GDI paths ---- */
enum { PT_CLOSE = 1, PT_LINE = 2, PT_BEZ = 4, PT_MOVE = 6 };
static void path_add(Path *p, float x, float y, int t) {
    if (p->n == p->cap) { p->cap = p->cap ? p->cap * 2 : 64; p->p = realloc(p->p, p->cap * sizeof *p->p); p->t = realloc(p->t, p->cap); }
    p->p[p->n].X = x; p->p[p->n].Y = y; p->t[p->n++] = t;
}
static void path_move(Path *p, float x, float y) {
    if (p->n && p->t[p->n - 1] == PT_MOVE) p->n--;
    path_add(p, x, y, PT_MOVE);
}
static void path_close(Path *p) { if (p->n && p->t[p->n - 1] != PT_MOVE) p->t[p->n - 1] |= PT_CLOSE; }
static void path_free(Path *p) { free(p->p); free(p->t); memset(p, 0, sizeof *p); }

/* Bezier segments of an elliptic arc; t runs from a1 by sweep (radians, screen y down). */
static void path_arc(Path *p, float cx, float cy, float rx, float ry, double a1, double sweep) {
    int n = (int)ceil(fabs(sweep) / (M_PI / 2) - 1e-6); if (n < 1) n = 1;
    double th = sweep / n, k = 4.0 / 3 * tan(th / 4);
    for (int i = 0; i < n; i++) {
        double t0 = a1 + i * th, t1 = t0 + th;
        float x0 = cx + rx * cos(t0), y0 = cy + ry * sin(t0), x3 = cx + rx * cos(t1), y3 = cy + ry * sin(t1);
        path_add(p, x0 - k * rx * sin(t0), y0 + k * ry * cos(t0), PT_BEZ);
        path_add(p, x3 + k * rx * sin(t1), y3 - k * ry * cos(t1), PT_BEZ);
        path_add(p, x3, y3, PT_BEZ);
    }
}
/* GDI arcs run counterclockwise on screen from the ray through (xs,ys) to the ray through (xe,ye). */
static void arc_geom(const int *r, float *cx, float *cy, float *rx, float *ry, double *a1, double *sw) {
    *cx = (r[0] + r[2]) / 2.0f; *cy = (r[1] + r[3]) / 2.0f; *rx = fabsf(r[2] - r[0]) / 2; *ry = fabsf(r[3] - r[1]) / 2;
    float kx = *rx ? *rx : 1, ky = *ry ? *ry : 1;
    *a1 = atan2((r[5] - *cy) / ky, (r[4] - *cx) / kx);
    double a2 = atan2((r[7] - *cy) / ky, (r[6] - *cx) / kx), s = a2 - *a1;
    while (s > 1e-9) s -= 2 * M_PI;
    if (s > -1e-9) s = -2 * M_PI;
    *sw = s;
}

/* ---- EMF recording ---- */
enum { EMR_HEADER = 1, EMR_POLYBEZIER, EMR_POLYGON, EMR_POLYLINE, EMR_POLYBEZIERTO, EMR_POLYLINETO,
       EMR_SETWINDOWEXTEX = 9, EMR_SETWINDOWORGEX, EMR_SETVIEWPORTEXTEX, EMR_SETVIEWPORTORGEX,
       EMR_EOF = 14, EMR_SETPIXELV, EMR_SETMAPMODE = 17, EMR_SETBKMODE = 18, EMR_SETPOLYFILLMODE, EMR_SETROP2,
       EMR_SETSTRETCHBLTMODE, EMR_SETTEXTALIGN, EMR_SETTEXTCOLOR = 24, EMR_SETBKCOLOR,
       EMR_MOVETOEX = 27, EMR_SAVEDC = 33, EMR_RESTOREDC, EMR_SETWORLDTRANSFORM,
       EMR_MODIFYWORLDTRANSFORM, EMR_SELECTOBJECT, EMR_CREATEPEN, EMR_CREATEBRUSHINDIRECT,
       EMR_DELETEOBJECT, EMR_ELLIPSE = 42, EMR_RECTANGLE, EMR_ROUNDRECT, EMR_ARC, EMR_CHORD, EMR_PIE,
       EMR_EXTFLOODFILL = 53, EMR_LINETO, EMR_ARCTO, EMR_SETMITERLIMIT = 58, EMR_BEGINPATH,
       EMR_ENDPATH, EMR_CLOSEFIGURE, EMR_FILLPATH, EMR_STROKEANDFILLPATH, EMR_STROKEPATH,
       EMR_FLATTENPATH, EMR_SELECTCLIPPATH = 67, EMR_GDICOMMENT = 70, EMR_EXTSELECTCLIPRGN = 75,
       EMR_BITBLT, EMR_STRETCHDIBITS = 81, EMR_EXTCREATEFONTINDIRECTW, EMR_EXTTEXTOUTW = 84,
       EMR_CREATEDIBPATTERNBRUSHPT = 94, EMR_EXTCREATEPEN };

#define RES_X 1920   /* the reference screen: 96 dpi */
#define RES_Y 1440
#define MM_X 508
#define MM_Y 381

static BYTE *rec(DC *d, UI type, UI size) {
    size = (size + 3) & ~3u;
    if (d->len + size > d->cap) { while (d->len + size > d->cap) d->cap = d->cap ? d->cap * 2 : 4096; d->buf = realloc(d->buf, d->cap); }
    BYTE *p = d->buf + d->len; memset(p, 0, size);
    ((UI *)p)[0] = type; ((UI *)p)[1] = size; d->len += size; d->nrec++;
    return p;
}
#define W32(p, off, v) (*(int32_t *)((BYTE *)(p) + (off)) = (int32_t)(v))
#define R32(p, off) (*(int32_t *)((BYTE *)(p) + (off)))

static void bound(DC *d, int x, int y) {
    int m = d->s.pen && d->s.pen->width > 1 ? d->s.pen->width / 2 + 1 : 1;
    RC r = {x - m, y - m, x + m, y + m};
    if (!d->hasbnd) { d->bnd = r; d->hasbnd = 1; return; }
    d->bnd.l = r.l < d->bnd.l ? r.l : d->bnd.l; d->bnd.t = r.t < d->bnd.t ? r.t : d->bnd.t;
    d->bnd.r = r.r > d->bnd.r ? r.r : d->bnd.r; d->bnd.b = r.b > d->bnd.b ? r.b : d->bnd.b;
}
static void rec_simple(DC *d, UI type, int n, const int *v) {
    BYTE *p = rec(d, type, 8 + 4 * n);
    for (int i = 0; i < n; i++) W32(p, 8 + 4 * i, v[i]);
}
static int free_slot(DC *d) {
    for (int i = 1; i < d->nslot; i++) if (!d->slot[i]) return i;
    int i = d->nslot ? d->nslot : 1;
    d->nslot = i + 16; d->slot = realloc(d->slot, d->nslot * sizeof *d->slot);
    memset(d->slot + i, 0, 16 * sizeof *d->slot);
    if (i == 1) d->slot[0] = NULL;
    return i;
}
static void put_dib(BYTE *p, int offh, int w, int h, const UI *pix) {
    /* BITMAPINFOHEADER then 32-bit bottom-up rows */
    BYTE *bi = p + offh;
    W32(bi, 0, 40); W32(bi, 4, w); W32(bi, 8, h); *(uint16_t *)(bi + 12) = 1; *(uint16_t *)(bi + 14) = 32;
    W32(bi, 20, w * h * 4);
    for (int y = 0; y < h; y++) memcpy(bi + 40 + (size_t)y * w * 4, pix + (size_t)(h - 1 - y) * w, w * 4);
}
/* Writes the creation record of o into the recording DC the first time it is selected there. */
static int bind(DC *d, Obj *o) {
    if (o->stock >= 0) return (int)(0x80000000u | o->stock);
    if (o->mdc == d) return o->mi;
    int i = free_slot(d); d->slot[i] = o; o->mdc = d; o->mi = i;
    BYTE *p;
    if (o->type == O_PEN && !o->ext) {
        p = rec(d, EMR_CREATEPEN, 28); W32(p, 8, i); W32(p, 12, o->style); W32(p, 16, o->width); W32(p, 24, o->color);
    } else if (o->type == O_PEN) {
        p = rec(d, EMR_EXTCREATEPEN, 52); W32(p, 8, i); W32(p, 12, 52); W32(p, 20, 52);
        W32(p, 28, o->style); W32(p, 32, o->width); W32(p, 40, o->color);
    } else if (o->type == O_BRUSH && o->style == 3) {
        int bits = o->pw * o->ph * 4;
        p = rec(d, EMR_CREATEDIBPATTERNBRUSHPT, 32 + 40 + bits);
        W32(p, 8, i); W32(p, 16, 32); W32(p, 20, 40); W32(p, 24, 72); W32(p, 28, bits);
        put_dib(p, 32, o->pw, o->ph, o->pix);
    } else if (o->type == O_BRUSH) {
        p = rec(d, EMR_CREATEBRUSHINDIRECT, 24); W32(p, 8, i); W32(p, 12, o->style); W32(p, 16, o->color); W32(p, 20, o->hatch);
    } else {
        p = rec(d, EMR_EXTCREATEFONTINDIRECTW, 332); W32(p, 8, i); memcpy(p + 12, &o->lf, sizeof o->lf);
    }
    return i;
}
static void unbind(Obj *o) {
    DC *d = o->mdc; if (!d) return;
    rec_simple(d, EMR_DELETEOBJECT, 1, &o->mi);
    d->slot[o->mi] = NULL; o->mdc = NULL;
}
static void rec_points(DC *d, UI type, const int *pt, int n) {
    BYTE *p = rec(d, type, 28 + 8 * n);
    int l = 0, t = 0, r = -1, b = -1;
    for (int i = 0; i < n; i++) {
        int x = pt[2 * i], y = pt[2 * i + 1];
        l = !i || x < l ? x : l; t = !i || y < t ? y : t; r = !i || x > r ? x : r; b = !i || y > b ? y : b;
        W32(p, 28 + 8 * i, x); W32(p, 32 + 8 * i, y); bound(d, x, y);
    }
    W32(p, 8, l); W32(p, 12, t); W32(p, 16, r); W32(p, 20, b); W32(p, 24, n);
}

/* ---- playing figures into a Graphics, or into a device DC's path ---- */
static void pts_xf(const float *m, PF *p, int n) {
    for (int i = 0; i < n; i++) { float x = p[i].X, y = p[i].Y; p[i].X = m[0] * x + m[2] * y + m[4]; p[i].Y = m[1] * x + m[3] * y + m[5]; }
}
static void *gp_path(Path *p, int fill) {
    BYTE *t = malloc(p->n ? p->n : 1); void *gp;
    for (int i = 0; i < p->n; i++) {
        int k = p->t[i] & ~PT_CLOSE;
        t[i] = (k == PT_MOVE ? 0 : k == PT_BEZ ? 3 : 1) | (p->t[i] & PT_CLOSE ? 0x80 : 0);
    }
    GdipCreatePath2(p->p, t, p->n, fill == 2 ? 1 : 0, &gp); free(t);
    return gp;
}
static void paint_path(DC *d, Path *p, int fill, int stroke) {
    if (!d->g || !p->n) return;
    void *gp = gp_path(p, d->s.pfm), *img, *br, *pen;
    if (fill && (br = gp_brush(d, &img))) { GdipFillPath(d->g, br, gp); GdipDeleteBrush(br); if (img) GdipDisposeImage(img); }
    if (stroke && (pen = gp_pen(d))) { GdipDrawPath(d->g, pen, gp); GdipDeletePen(pen); }
    GdipDeletePath(gp);
}
/* A figure from points in logical units: joins the open path, or is drawn at once. */
static void figure(DC *d, Path *f, int closed) {
    if (d->inpath) {
        for (int i = 0; i < f->n; i++) {
            if (f->t[i] == PT_MOVE) path_move(&d->path, f->p[i].X, f->p[i].Y);
            else path_add(&d->path, f->p[i].X, f->p[i].Y, f->t[i]);
        }
    } else paint_path(d, f, closed, 1);
    path_free(f);
}
static void fig_start(DC *d, Path *f) {   /* a figure that continues from the current position */
    if (d->inpath && d->path.n) return;
    path_add(f, d->s.cp.X, d->s.cp.Y, PT_MOVE);
}
static void dev_shape(DC *d, int type, const int *v) {
    Path f = {0}; float cx, cy, rx, ry; double a1, sw;
    int l = v[0], t = v[1], r = v[2], b = v[3];
    if (type == EMR_ROUNDRECT) { l = fmin(v[0], v[2]); r = fmax(v[0], v[2]); t = fmin(v[1], v[3]); b = fmax(v[1], v[3]); }   /* as GDI orders them */
    switch (type) {
    case EMR_RECTANGLE:
        path_add(&f, l, t, PT_MOVE); path_add(&f, r, t, PT_LINE); path_add(&f, r, b, PT_LINE); path_add(&f, l, b, PT_LINE | PT_CLOSE);
        break;
    case EMR_ROUNDRECT: {
        float ex = fminf(abs(v[4]), abs(r - l)) / 2, ey = fminf(abs(v[5]), abs(b - t)) / 2;
        path_add(&f, r - ex, t, PT_MOVE);
        path_arc(&f, r - ex, t + ey, ex, ey, -M_PI / 2, M_PI / 2);
        path_add(&f, r, b - ey, PT_LINE); path_arc(&f, r - ex, b - ey, ex, ey, 0, M_PI / 2);
        path_add(&f, l + ex, b, PT_LINE); path_arc(&f, l + ex, b - ey, ex, ey, M_PI / 2, M_PI / 2);
        path_add(&f, l, t + ey, PT_LINE); path_arc(&f, l + ex, t + ey, ex, ey, M_PI, M_PI / 2);
        path_close(&f);
        break; }
    case EMR_ELLIPSE:
        cx = (l + r) / 2.0f; cy = (t + b) / 2.0f;
        path_add(&f, cx + fabsf(r - l) / 2, cy, PT_MOVE);
        path_arc(&f, cx, cy, fabsf(r - l) / 2, fabsf(b - t) / 2, 0, -2 * M_PI); path_close(&f);
        break;
    default: { /* ARC, ARCTO, CHORD, PIE */
        arc_geom(v, &cx, &cy, &rx, &ry, &a1, &sw);
        float sx = cx + rx * cos(a1), sy = cy + ry * sin(a1);
        if (type == EMR_ARCTO) { fig_start(d, &f); path_add(&f, sx, sy, PT_LINE); }
        else if (type == EMR_PIE) { path_add(&f, cx, cy, PT_MOVE); path_add(&f, sx, sy, PT_LINE); }
        else path_add(&f, sx, sy, PT_MOVE);
        path_arc(&f, cx, cy, rx, ry, a1, sw);
        if (type == EMR_ARCTO) { d->s.cp = f.p[f.n - 1]; }
        if (type == EMR_CHORD || type == EMR_PIE) path_close(&f);
    } }
    figure(d, &f, type != EMR_ARC && type != EMR_ARCTO);
}
static void dev_poly(DC *d, int type, const PF *pt, int n) {
    Path f = {0};
    if (n <= 0) return;
    int to = type == EMR_POLYLINETO || type == EMR_POLYBEZIERTO;
    int k = type == EMR_POLYBEZIER || type == EMR_POLYBEZIERTO ? PT_BEZ : PT_LINE;
    if (to) fig_start(d, &f); else path_add(&f, pt[0].X, pt[0].Y, PT_MOVE);
    for (int i = to ? 0 : 1; i < n; i++) path_add(&f, pt[i].X, pt[i].Y, k);
    if (type == EMR_POLYGON) path_close(&f);
    if (to) d->s.cp = pt[n - 1];
    figure(d, &f, type == EMR_POLYGON);
}
static void dev_lineto(DC *d, float x, float y) {
    Path f = {0};
    fig_start(d, &f);
    path_add(&f, x, y, PT_LINE); d->s.cp.X = x; d->s.cp.Y = y;
    figure(d, &f, 0);
}
static void dev_moveto(DC *d, float x, float y) {
    d->s.cp.X = x; d->s.cp.Y = y;
    if (d->inpath) path_move(&d->path, x, y);
}

/* Text at (x,y) by the DC's alignment: drawn, or outlined into the open path. */
static void dev_text(DC *d, float x, float y, const uint16_t *w, int n) {
    Fnt f; fnt_open(d->s.font, &f);
    void *g = d->g; int tmpg = 0;
    if (!g && d->kind == DC_DEV && !GdipCreateFromHDC(H2P(d->key), &g)) tmpg = 1;
    int ta = d->s.ta;
    if (ta & 1) { x = d->s.cp.X; y = d->s.cp.Y; }
    float tw = text_width(g, &f, w, n), ox = 0, oy;
    if ((ta & 6) == 2) ox = -tw; else if ((ta & 6) == 6) ox = -tw / 2;
    oy = (ta & 24) == 24 ? -f.asc : (ta & 8) ? -(f.asc + f.desc) : 0;
    float ang = -d->s.font->lf.esc / 10.0f, ca = cos(ang * M_PI / 180), sa = sin(ang * M_PI / 180);
    if (ta & 1) { d->s.cp.X = x + tw * ca; d->s.cp.Y = y + tw * sa; }
    RF lay = {ox, oy, 0, 0};
    if (d->inpath) {
        void *gp; GdipCreatePath(0, &gp);
        GdipAddPathString(gp, w, n, f.fam, f.style, f.em, &lay, typo_format());
        int c = 0; GdipGetPointCount(gp, &c);
        if (c > 0) {
            PF *p = malloc(c * sizeof *p); BYTE *t = malloc(c);
            GdipGetPathPoints(gp, p, c); GdipGetPathTypes(gp, t, c);
            float m[6] = {ca, sa, -sa, ca, x, y}; pts_xf(m, p, c);
            for (int i = 0; i < c; i++) {
                int k = t[i] & 7, ty = k == 0 ? PT_MOVE : k == 3 ? PT_BEZ : PT_LINE;
                if (ty == PT_MOVE) path_move(&d->path, p[i].X, p[i].Y); else path_add(&d->path, p[i].X, p[i].Y, ty);
                if (t[i] & 0x80) path_close(&d->path);
            }
            free(p); free(t);
        }
        GdipDeletePath(gp);
    } else if (d->g && n > 0) {
        UI st; void *br;
        GdipSaveGraphics(d->g, &st);
        GdipTranslateWorldTransform(d->g, x, y, 0); GdipRotateWorldTransform(d->g, ang, 0);
        if (d->s.bkm == 2) { GdipCreateSolidFill(argb(d->s.bc), &br); GdipFillRectangle(d->g, br, ox, oy, tw, f.asc + f.desc); GdipDeleteBrush(br); }
        GdipCreateSolidFill(argb(d->s.tc), &br);
        GdipDrawString(d->g, w, n, f.font, &lay, typo_format(), br);
        GdipDeleteBrush(br); GdipRestoreGraphics(d->g, st);
    }
    if (tmpg) GdipDeleteGraphics(g);
    fnt_close(&f);
}

/* ---- metafile bytes ---- */
static int rec_ok(const BYTE *b, int n, int off) { return off + 8 <= n && R32(b, off + 4) >= 8 && off + R32(b, off + 4) <= n; }
static int data_off = -1;   /* where libgdiplus keeps a loaded metafile's records */

static void *gp_from_bytes(const BYTE *b, int n) {
    char name[] = "/tmp/emfboxXXXXXX"; int fd = mkstemp(name); void *gp = NULL;
    if (fd < 0) return NULL;
    if (write(fd, b, n) == n) { int l; uint16_t *w = u16(name, -1, &l); GdipCreateMetafileFromFile(w, &gp); free(w); }
    close(fd); unlink(name);
    return gp;
}
/* libgdiplus reads 88 header bytes of a metafile, or 100 where its nSize holds the first
 * extension, then keeps nBytes - nSize bytes from there (the tail of the file is cut off), with
 * nSize set to where it found the description or the records to start. Where it keeps them in
 * its GpMetafile is found once from a metafile made here. */
static int data_skip(const BYTE *hdr) { return R32(hdr, 44) >= 100 ? 100 : 88; }
static void calibrate(const BYTE *b, int n, void *gp) {
    BYTE hdr[256];
    if (GdipGetMetafileHeaderFromMetafile(gp, hdr)) return;
    int want = n - R32(hdr, 44);
    for (int off = 0; off < 1024 && data_off < 0; off += 8) {
        BYTE *q = (BYTE *)gp + off;
        if (*(int *)(q + 8) == want && *(BYTE **)q && !memcmp(*(BYTE **)q, b + data_skip(hdr), want)) data_off = off;
    }
}
static Emf *emf_of(void *gp) { for (int i = 0; i < nemf; i++) if (emfs[i].gp == gp) return &emfs[i]; return NULL; }
static int keep_emf(BYTE *b, int n) {
    void *gp = gp_from_bytes(b, n);
    if (!gp) { free(b); return 0; }
    if (data_off < 0) calibrate(b, n, gp);
    emfs = realloc(emfs, (nemf + 1) * sizeof *emfs); emfs[nemf].gp = gp; emfs[nemf].b = b; emfs[nemf++].n = n;
    return P2H(gp);
}
int CreateEnhMetaFileA(int, int, int *, const char *); int CloseEnhMetaFile(int); int DeleteEnhMetaFile(int);
/* The bytes of any metafile handle: ours, or one that System.Drawing made. The caller frees them. */
static BYTE *emf_bytes(int h, int *n) {
    void *gp = H2P(h); Emf *e = emf_of(gp); BYTE hdr[256];
    if (!gp) return NULL;
    if (e) { BYTE *b = malloc(e->n); memcpy(b, e->b, e->n); *n = e->n; return b; }
    if (data_off < 0) { int r[4] = {0, 0, 1, 1}; DeleteEnhMetaFile(CloseEnhMetaFile(CreateEnhMetaFileA(0, 0, r, ""))); }
    if (data_off < 0 || GdipGetMetafileHeaderFromMetafile(gp, hdr) || R32(hdr, 0) < 3 || R32(hdr, 0) > 5) return NULL;
    BYTE *data = *(BYTE **)((BYTE *)gp + data_off); int len = *(int *)((BYTE *)gp + data_off + 8);
    int skip = data_skip(hdr), nd = R32(hdr, 100), od = R32(hdr, 104), hs = R32(hdr, 44), off;
    BYTE *b = calloc(1, skip + len + 20);
    memcpy(b, hdr + 40, 88); memcpy(b + skip, data, len);
    if (nd > 0 && od >= 88 && od + 2 * nd <= skip + len) hs = od + 2 * nd;   /* the description follows */
    W32(b, 4, (hs + 3) & ~3);
    for (off = 0; rec_ok(b, skip + len, off) && R32(b, off) != EMR_EOF; off += R32(b, off + 4)) {}
    BYTE *eof = b + off; memset(eof, 0, 20);   /* the EOF record, whose tail libgdiplus left out */
    W32(eof, 0, EMR_EOF); W32(eof, 4, 20); W32(eof, 12, 16); W32(eof, 16, 20);
    *n = off + 20; W32(b, 48, *n);
    return b;
}

/* ---- exported: metafiles ---- */
int CreateEnhMetaFileA(int hdcRef, int dummy, int *rect, const char *desc) {
    pthread_mutex_lock(&lock);
    DC *d; int h = own_dc(DC_REC, &d);
    d->frame.l = rect[0]; d->frame.t = rect[1]; d->frame.r = rect[2]; d->frame.b = rect[3];
    int l; uint16_t *w = u16(desc, -1, &l);
    d->desc = w; d->ndesc = l + 2;
    rec(d, EMR_HEADER, 108 + d->ndesc * 2);
    pthread_mutex_unlock(&lock);
    return h;
}
int CloseEnhMetaFile(int hdc) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); int h = 0;
    if (d && d->kind == DC_REC) {
        BYTE *p = rec(d, EMR_EOF, 20); W32(p, 12, 16); W32(p, 16, 20);
        BYTE *hd = d->buf;
        if (d->hasbnd) { W32(hd, 8, d->bnd.l); W32(hd, 12, d->bnd.t); W32(hd, 16, d->bnd.r); W32(hd, 20, d->bnd.b); }
        else { W32(hd, 16, -1); W32(hd, 20, -1); }
        W32(hd, 24, d->frame.l); W32(hd, 28, d->frame.t); W32(hd, 32, d->frame.r); W32(hd, 36, d->frame.b);
        W32(hd, 40, 0x464D4520); W32(hd, 44, 0x10000); W32(hd, 48, d->len); W32(hd, 52, d->nrec);
        *(uint16_t *)(hd + 56) = d->nslot ? d->nslot : 1; W32(hd, 60, d->ndesc); W32(hd, 64, 108);
        W32(hd, 72, RES_X); W32(hd, 76, RES_Y); W32(hd, 80, MM_X); W32(hd, 84, MM_Y);
        W32(hd, 100, MM_X * 1000); W32(hd, 104, MM_Y * 1000);
        memcpy(hd + 108, d->desc, (d->ndesc - 2) * 2);
        for (int i = 0; i < d->nslot; i++) if (d->slot[i] && (uintptr_t)d->slot[i] > 1) d->slot[i]->mdc = NULL;
        h = keep_emf(d->buf, d->len);
        free(d->slot); free(d->desc); path_free(&d->path);
        void *box = (BYTE *)d - offsetof(DcBox, dc); reg_del(box); free(box);
    }
    pthread_mutex_unlock(&lock);
    return h;
}
int DeleteEnhMetaFile(int h) {
    pthread_mutex_lock(&lock);
    void *gp = H2P(h); Emf *e = emf_of(gp);
    if (e) { free(e->b); *e = emfs[--nemf]; GdipDisposeImage(gp); }   /* one System.Drawing made stays with its Metafile */
    pthread_mutex_unlock(&lock);
    return h != 0;
}
int CopyEnhMetaFileA(int h, const char *file) {
    int n, r = 0;
    if (((uintptr_t)file & 0xFFFFFFFFu) == 0) file = NULL;
    pthread_mutex_lock(&lock);
    BYTE *b = emf_bytes(h, &n);
    if (b && file) { FILE *f = fopen(file, "wb"); if (f) { fwrite(b, 1, n, f); fclose(f); } else { free(b); b = NULL; } }
    if (b) r = keep_emf(b, n);
    pthread_mutex_unlock(&lock);
    return r;
}

/* ---- playing ---- */
static void xf_mul(const float *a, const float *b, float *o) {   /* o = a then b */
    float r[6] = {a[0] * b[0] + a[1] * b[2], a[0] * b[1] + a[1] * b[3], a[2] * b[0] + a[3] * b[2],
                  a[2] * b[1] + a[3] * b[3], a[4] * b[0] + a[5] * b[2] + b[4], a[4] * b[1] + a[5] * b[3] + b[5]};
    memcpy(o, r, sizeof r);
}
/* Maps the metafile's frame (0.01 mm) onto the rectangle r in the target's units. */
static void frame_map(const BYTE *b, const int *r, float *m) {
    float dw = R32(b, 72), dh = R32(b, 76), mw = R32(b, 80), mh = R32(b, 84);
    if (mw <= 0 || mh <= 0 || dw <= 0 || dh <= 0) { dw = RES_X; dh = RES_Y; mw = MM_X; mh = MM_Y; }
    float fx0 = R32(b, 24) * dw / (mw * 100), fy0 = R32(b, 28) * dh / (mh * 100);
    float fx1 = R32(b, 32) * dw / (mw * 100), fy1 = R32(b, 36) * dh / (mh * 100);
    if (fx1 - fx0 < 1 || fy1 - fy0 < 1) { fx0 = R32(b, 8); fy0 = R32(b, 12); fx1 = R32(b, 16) + 1; fy1 = R32(b, 20) + 1; }
    float sx = (r[2] - r[0]) / (fx1 - fx0 ? fx1 - fx0 : 1), sy = (r[3] - r[1]) / (fy1 - fy0 ? fy1 - fy0 : 1);
    m[0] = sx; m[1] = 0; m[2] = 0; m[3] = sy; m[4] = r[0] - fx0 * sx; m[5] = r[1] - fy0 * sy;
}
/* The records that set how a file's coordinates reach its device: the world transform and the
 * map mode's window and viewport. They change s and return 1. */
static int page_rec(DcState *s, const BYTE *r) {
    int type = R32(r, 0), v0 = R32(r, 8), v1 = R32(r, 12);
    switch (type) {
    case EMR_SETWORLDTRANSFORM: memcpy(s->xf, r + 8, 24); return 1;
    case EMR_MODIFYWORLDTRANSFORM: {
        float m[6]; memcpy(m, r + 8, 24); int mode = R32(r, 32);
        if (mode == 1) { float id[6] = {1, 0, 0, 1, 0, 0}; memcpy(s->xf, id, sizeof id); }
        else if (mode == 2) xf_mul(m, s->xf, s->xf);
        else if (mode == 3) xf_mul(s->xf, m, s->xf);
        else if (mode == 4) memcpy(s->xf, m, 24);
        return 1; }
    case EMR_SETMAPMODE: s->mm = v0; return 1;
    case EMR_SETWINDOWEXTEX: case EMR_SETVIEWPORTEXTEX: if (!v0 || !v1) return 1;   /* fall through */
    case EMR_SETWINDOWORGEX: case EMR_SETVIEWPORTORGEX:
        (&s->we)[type - EMR_SETWINDOWEXTEX].X = v0; (&s->we)[type - EMR_SETWINDOWEXTEX].Y = v1; return 1;
    }
    return 0;
}
/* The world transform, then the window-to-viewport mapping of the map mode. */
static void page_xf(const DcState *s, float *m) {
    float sx = 1, sy = 1;
    if (s->mm == 7 || s->mm == 8) { sx = s->ve.X / s->we.X; sy = s->ve.Y / s->we.Y; }
    if (s->mm == 7) { float k = fminf(fabsf(sx), fabsf(sy)); sx = copysignf(k, sx); sy = copysignf(k, sy); }   /* isotropic */
    float map[6] = {sx, 0, 0, sy, s->vo.X - s->wo.X * sx, s->vo.Y - s->wo.Y * sy};
    xf_mul(s->xf, map, m);
}
static void apply_xf(DC *d) {   /* then the frame */
    float m[6]; void *mx; page_xf(&d->s, m); xf_mul(m, d->base, m);
    GdipCreateMatrix2(m[0], m[1], m[2], m[3], m[4], m[5], &mx); GdipSetWorldTransform(d->g, mx); GdipDeleteMatrix(mx);
}
static Obj *rec_obj(const BYTE *r) {   /* an object described by a creation record */
    Obj *o = calloc(1, sizeof *o); o->stock = -1;
    switch (R32(r, 0)) {
    case EMR_CREATEPEN: o->type = O_PEN; o->style = R32(r, 12); o->width = R32(r, 16); o->color = R32(r, 24); break;
    case EMR_EXTCREATEPEN: o->type = O_PEN; o->ext = 1; o->style = R32(r, 28); o->width = R32(r, 32); o->color = R32(r, 40);
        if (R32(r, 36) == 1) o->style = (o->style & ~0xF) | 5;
        break;
    case EMR_CREATEBRUSHINDIRECT: o->type = O_BRUSH; o->style = R32(r, 12); o->color = R32(r, 16); o->hatch = R32(r, 20); break;
    case EMR_CREATEDIBPATTERNBRUSHPT: {
        o->type = O_BRUSH; o->style = 3;
        const BYTE *bi = r + R32(r, 16), *bits = r + R32(r, 24);
        int w = R32(bi, 4), h = R32(bi, 8), bpp = *(uint16_t *)(bi + 14), up = h > 0;
        if (h < 0) h = -h;
        if (bpp != 32 || w <= 0 || h <= 0) { o->style = 0; break; }
        o->pw = w; o->ph = h; o->pix = malloc((size_t)w * h * 4);
        for (int y = 0; y < h; y++) memcpy(o->pix + (size_t)y * w, bits + (size_t)(up ? h - 1 - y : y) * w * 4, w * 4);
        for (int i = 0; i < w * h; i++) o->pix[i] |= 0xFF000000u;
        break; }
    default: o->type = O_FONT; memcpy(&o->lf, r + 12, sizeof o->lf);
    }
    return o;
}
static void free_obj(Obj *o) { if (o && o->stock < 0) { free(o->pix); free(o); } }

static void drop_from(DcState *s, Obj *o) {   /* a deleted object: the DC falls back to stock */
    if (s->pen == o) s->pen = &stock[7];
    if (s->brush == o) s->brush = &stock[0];
    if (s->font == o) s->font = &stock[13];
}
static void select_into(DC *d, Obj *o) {
    if (!o) return;
    if (o->type == O_PEN) d->s.pen = o; else if (o->type == O_BRUSH) d->s.brush = o; else if (o->type == O_FONT) d->s.font = o;
}
static PF *rec_pts(const BYTE *r, int off, int n) {
    PF *p = malloc((n ? n : 1) * sizeof *p);
    for (int i = 0; i < n; i++) { p[i].X = R32(r, off + 8 * i); p[i].Y = R32(r, off + 4 + 8 * i); }
    return p;
}
static void dib_draw(DC *d, const BYTE *r, int x, int y, int w, int h, int sx, int sy, int sw, int sh, int offbmi, int offbits) {
    const BYTE *bi = r + offbmi, *bits = r + offbits;
    int bw = R32(bi, 4), bh = R32(bi, 8), bpp = *(uint16_t *)(bi + 14), up = bh > 0;
    if (bh < 0) bh = -bh;
    if ((bpp != 32 && bpp != 24) || bw <= 0 || bh <= 0) return;
    if (up) sy = bh - sy - sh;
    int stride = ((bw * bpp / 8) + 3) & ~3, aw = abs(w), ah = abs(h);
    /* HALFTONE averages; the other modes pick pixels, so the picture is stretched here. */
    int nn = d->s.sbm != 4 && aw > 0 && ah > 0 && aw <= 4096 && ah <= 4096 && sw > 0 && sh > 0;
    int pw = nn ? aw : bw, ph = nn ? ah : bh;
    UI *pix = malloc((size_t)pw * ph * 4); void *img;
    for (int yy = 0; yy < ph; yy++) {
        int srcy = nn ? sy + yy * sh / ah : yy; if (srcy < 0) srcy = 0; if (srcy >= bh) srcy = bh - 1;
        const BYTE *row = bits + (size_t)(up ? bh - 1 - srcy : srcy) * stride;
        for (int xx = 0; xx < pw; xx++) {
            int srcx = nn ? sx + xx * sw / aw : xx; if (srcx < 0) srcx = 0; if (srcx >= bw) srcx = bw - 1;
            const BYTE *px = row + srcx * bpp / 8;
            pix[(size_t)yy * pw + xx] = 0xFF000000u | (px[2] << 16) | (px[1] << 8) | px[0];
        }
    }
    GdipCreateBitmapFromScan0(pw, ph, pw * 4, ARGB32, (BYTE *)pix, &img);
    GdipSetPixelOffsetMode(d->g, 4);
    if (nn) GdipDrawImageRectRect(d->g, img, x, y, w, h, 0, 0, pw, ph, 2, NULL, NULL, NULL);
    else GdipDrawImageRectRect(d->g, img, x, y, w, h, sx, sy, sw, sh, 2, NULL, NULL, NULL);
    GdipDisposeImage(img); free(pix);
}

/* One record into a Graphics (d->g set) through the device DC machinery. */
static void play_dev(DC *d, const BYTE *r) {
    int type = R32(r, 0), v[8]; PF *p; int n;
    for (int i = 0; i < 8; i++) v[i] = R32(r, 8 + 4 * i);
    if (page_rec(&d->s, r)) { apply_xf(d); return; }
    switch (type) {
    case EMR_POLYBEZIER: case EMR_POLYGON: case EMR_POLYLINE: case EMR_POLYBEZIERTO: case EMR_POLYLINETO:
        n = R32(r, 24); p = rec_pts(r, 28, n); dev_poly(d, type, p, n); free(p); break;
    case EMR_SETPIXELV: {
        void *br; GdipCreateSolidFill(argb(v[2]), &br); GdipFillRectangle(d->g, br, v[0], v[1], 1, 1); GdipDeleteBrush(br); break; }
    case EMR_SETBKMODE: d->s.bkm = v[0]; break;
    case EMR_SETPOLYFILLMODE: d->s.pfm = v[0]; break;
    case EMR_SETROP2: d->s.rop = v[0]; break;
    case EMR_SETSTRETCHBLTMODE: d->s.sbm = v[0]; break;
    case EMR_SETTEXTALIGN: d->s.ta = v[0]; break;
    case EMR_SETTEXTCOLOR: d->s.tc = v[0]; break;
    case EMR_SETBKCOLOR: d->s.bc = v[0]; break;
    case EMR_MOVETOEX: dev_moveto(d, v[0], v[1]); break;
    case EMR_SAVEDC: if (d->sp < 32) { d->stack[d->sp] = d->s; GdipSaveGraphics(d->g, &d->stack[d->sp].gstate); d->sp++; } break;
    case EMR_RESTOREDC: {
        int k = v[0] < 0 ? d->sp + v[0] : v[0] - 1;
        if (k >= 0 && k < d->sp) { UI gs = d->stack[k].gstate; d->s = d->stack[k]; d->sp = k; GdipRestoreGraphics(d->g, gs); apply_xf(d); }
        break; }
    case EMR_SELECTOBJECT:
        if ((UI)v[0] & 0x80000000u) select_into(d, &stock[(v[0] & 0xFF) % 20]);
        else if (v[0] > 0 && v[0] < d->ntab) select_into(d, d->tab[v[0]]);
        break;
    case EMR_CREATEPEN: case EMR_CREATEBRUSHINDIRECT: case EMR_EXTCREATEFONTINDIRECTW:
    case EMR_CREATEDIBPATTERNBRUSHPT: case EMR_EXTCREATEPEN:
        if (v[0] > 0 && v[0] < d->ntab) { free_obj(d->tab[v[0]]); d->tab[v[0]] = rec_obj(r); }
        break;
    case EMR_DELETEOBJECT:
        if (v[0] > 0 && v[0] < d->ntab && d->tab[v[0]]) {
            Obj *o = d->tab[v[0]];
            drop_from(&d->s, o);
            for (int i = 0; i < d->sp; i++) drop_from(&d->stack[i], o);
            free_obj(o); d->tab[v[0]] = NULL;
        }
        break;
    case EMR_ELLIPSE: case EMR_RECTANGLE: case EMR_ROUNDRECT: case EMR_ARC: case EMR_CHORD: case EMR_PIE: case EMR_ARCTO:
        dev_shape(d, type, v); break;
    case EMR_LINETO: dev_lineto(d, v[0], v[1]); break;
    case EMR_SETMITERLIMIT: d->s.miter = v[0]; break;
    case EMR_BEGINPATH: path_free(&d->path); d->inpath = 1; break;
    case EMR_ENDPATH: d->inpath = 0; break;
    case EMR_CLOSEFIGURE: path_close(&d->path); break;
    case EMR_FILLPATH: case EMR_STROKEANDFILLPATH: case EMR_STROKEPATH:
        paint_path(d, &d->path, type != EMR_STROKEPATH, type != EMR_FILLPATH); path_free(&d->path); break;
    case EMR_FLATTENPATH: break;
    case EMR_SELECTCLIPPATH: {
        static const int mode[6] = {0, 1, 2, 3, 4, 0};
        if (d->path.n) { void *gp = gp_path(&d->path, d->s.pfm); GdipSetClipPath(d->g, gp, mode[v[0] % 6]); GdipDeletePath(gp); }
        path_free(&d->path); break; }
    case EMR_EXTSELECTCLIPRGN: if (v[0] == 0) { GdipResetClip(d->g); } break;
    case EMR_BITBLT: {  /* without a source: the rectangle in the current brush */
        if (R32(r, 84) == 0) { Path f = {0}; Obj *pen = d->s.pen; d->s.pen = &stock[8];
            path_add(&f, v[4], v[5], PT_MOVE); path_add(&f, v[4] + v[6], v[5], PT_LINE);
            path_add(&f, v[4] + v[6], v[5] + v[7], PT_LINE); path_add(&f, v[4], v[5] + v[7], PT_LINE | PT_CLOSE);
            paint_path(d, &f, 1, 0); path_free(&f); d->s.pen = pen; }
        else if (R32(r, 92)) dib_draw(d, r, v[4], v[5], v[6], v[7], R32(r, 44), R32(r, 48), v[6], v[7], R32(r, 84), R32(r, 92));
        break; }
    case EMR_STRETCHDIBITS:
        if (R32(r, 56)) dib_draw(d, r, v[4], v[5], R32(r, 72), R32(r, 76), v[6], v[7], R32(r, 40), R32(r, 44), R32(r, 48), R32(r, 56));
        break;
    case EMR_EXTTEXTOUTW: {
        int nc = R32(r, 44), off = R32(r, 48);
        uint16_t *w = malloc((nc + 1) * 2); memcpy(w, r + off, nc * 2);
        dev_text(d, R32(r, 36), R32(r, 40), w, nc); free(w); break; }
    default: break;   /* EXTFLOODFILL, GDICOMMENT and the rest: kept in the EMF, not drawn */
    }
}

/* Records played into a recording DC join it, their objects renumbered. The file's own world
 * transform and map mode, followed through its SaveDC and RestoreDC, join as one world transform
 * that ends in the frame's. EMF+ records are left out: they draw in the frame of their own file,
 * and readers that meet them draw no EMF record after them. */
typedef struct { DC *d; int *map; int nmap; float m[6]; DcState s, st[32]; int sp; } Join;
static void play_rec(Join *j, const BYTE *r) {
    int type = R32(r, 0), size = R32(r, 4);
    if (type == EMR_HEADER || type == EMR_EOF || (type == EMR_GDICOMMENT && size >= 16 && R32(r, 12) == 0x2B464D45)) return;
    if (page_rec(&j->s, r)) {
        float m[6]; page_xf(&j->s, m); xf_mul(m, j->m, m);
        BYTE *p = rec(j->d, EMR_SETWORLDTRANSFORM, 32); memcpy(p + 8, m, 24); return;
    }
    if (type == EMR_SAVEDC && j->sp < 32) j->st[j->sp++] = j->s;
    if (type == EMR_RESTOREDC) {
        int k = R32(r, 8) < 0 ? j->sp + R32(r, 8) : R32(r, 8) - 1;
        if (k >= 0 && k < j->sp) { j->s = j->st[k]; j->sp = k; }
    }
    BYTE *p = rec(j->d, type, size); memcpy(p, r, size);
    switch (type) {
    case EMR_CREATEPEN: case EMR_CREATEBRUSHINDIRECT: case EMR_EXTCREATEFONTINDIRECTW:
    case EMR_CREATEDIBPATTERNBRUSHPT: case EMR_EXTCREATEPEN: {
        int o = R32(r, 8);
        if (o <= 0 || o > 65535) break;
        if (o >= j->nmap) { j->map = realloc(j->map, (o + 1) * sizeof *j->map); memset(j->map + j->nmap, 0, (o + 1 - j->nmap) * sizeof *j->map); j->nmap = o + 1; }
        if (j->map[o]) j->d->slot[j->map[o]] = NULL;
        int k = free_slot(j->d); j->d->slot[k] = (Obj *)1; j->map[o] = k; W32(p, 8, k); break; }
    case EMR_SELECTOBJECT: case EMR_DELETEOBJECT: {
        int o = R32(r, 8);
        if ((UI)o & 0x80000000u) break;
        if (o > 0 && o < j->nmap && j->map[o]) { W32(p, 8, j->map[o]); if (type == EMR_DELETEOBJECT) { j->d->slot[j->map[o]] = NULL; j->map[o] = 0; } }
        break; }
    }
}
static void join_begin(Join *j, DC *d, const BYTE *b, const int *rect) {
    memset(j, 0, sizeof *j); j->d = d; state_init(&j->s); frame_map(b, rect, j->m);
    rec(d, EMR_SAVEDC, 8);
    BYTE *p = rec(d, EMR_MODIFYWORLDTRANSFORM, 36); memcpy(p + 8, j->m, 24); W32(p, 32, 2);
    bound(d, rect[0], rect[1]); bound(d, rect[2], rect[3]);
}
static void join_end(Join *j) {
    for (int i = 1; i < j->nmap; i++) if (j->map[i]) { rec_simple(j->d, EMR_DELETEOBJECT, 1, &j->map[i]); j->d->slot[j->map[i]] = NULL; }
    int m1 = -1; rec_simple(j->d, EMR_RESTOREDC, 1, &m1);
    free(j->map);
}
static void dev_begin(DC *d, void *g, const BYTE *b, const int *rect) {
    memset(d, 0, sizeof *d); d->kind = DC_DEV; state_init(&d->s); d->g = g;
    frame_map(b, rect, d->base);
    d->ntab = (*(uint16_t *)(b + 56)) + 1; d->tab = calloc(d->ntab, sizeof *d->tab);
    GdipSaveGraphics(g, &d->g0); apply_xf(d);
}
static void dev_end(DC *d) {
    GdipRestoreGraphics(d->g, d->g0);
    for (int i = 0; i < d->ntab; i++) free_obj(d->tab[i]);
    free(d->tab); path_free(&d->path);
}

int PlayEnhMetaFile(int hdc, int hemf, int *rect) {
    int n, ok = 0;
    pthread_mutex_lock(&lock);
    BYTE *b = emf_bytes(hemf, &n); DC *t = dc_of(hdc);
    if (b && t && t->kind == DC_REC) {
        Join j; join_begin(&j, t, b, rect);
        for (int off = 0; rec_ok(b, n, off); off += R32(b, off + 4)) play_rec(&j, b + off);
        join_end(&j); ok = 1;
    } else if (b && t && t->kind == DC_DEV) {
        void *g; DC d;
        if (!GdipCreateFromHDC(H2P(hdc), &g)) {
            dev_begin(&d, g, b, rect);
            for (int off = 0; rec_ok(b, n, off); off += R32(b, off + 4)) play_dev(&d, b + off);
            dev_end(&d); GdipDeleteGraphics(g); ok = 1;
        }
    }
    free(b);
    pthread_mutex_unlock(&lock);
    return ok;
}

/* EnumEnhMetaFile hands each record to the callback with a handle table (this Enum context). */
typedef struct Enum { UI table[4]; Join j; DC dev; int kind; struct Enum *up; } Enum;
static Enum *enums;
typedef int (*EnumProc)(int, int, int, int, int);
int EnumEnhMetaFile(int hdc, int hemf, EnumProc proc, int data, int *rect) {
    int n, ok = 1; void *g = NULL;
    pthread_mutex_lock(&lock);
    BYTE *b = emf_bytes(hemf, &n); DC *t = dc_of(hdc);
    if (!b || !t || !proc) { free(b); pthread_mutex_unlock(&lock); return 0; }
    Enum *e = calloc(1, sizeof *e); e->kind = t->kind; e->up = enums; enums = e;
    if (t->kind == DC_REC) join_begin(&e->j, t, b, rect);
    else if (t->kind == DC_DEV && !GdipCreateFromHDC(H2P(hdc), &g)) dev_begin(&e->dev, g, b, rect);
    else e->kind = 0;
    int nobj = (*(uint16_t *)(b + 56)) ? *(uint16_t *)(b + 56) : 1;
    for (int off = 0; ok && rec_ok(b, n, off); off += R32(b, off + 4))
        ok = proc(hdc, P2H(e), P2H(b + off), nobj, data);
    if (e->kind == DC_REC) join_end(&e->j);
    else if (e->kind == DC_DEV) { dev_end(&e->dev); GdipDeleteGraphics(g); }
    enums = e->up; free(e); free(b);
    pthread_mutex_unlock(&lock);
    return ok != 0;
}
int PlayEnhMetaFileRecord(int hdc, int table, int record, int nobj) {
    Enum *e = H2P(table);
    if (!record) return 0;
    pthread_mutex_lock(&lock);
    for (Enum *x = enums; x; x = x->up) if (x == e) {
        if (e->kind == DC_REC) play_rec(&e->j, H2P(record));
        else if (e->kind == DC_DEV) play_dev(&e->dev, H2P(record));
    }
    pthread_mutex_unlock(&lock);
    return 1;
}

/* ---- exported: objects ---- */
int GetStockObject(int n) { init_stock(); return n >= 0 && n < 20 ? P2H(&stock[n]) : 0; }
int CreatePen(int style, int width, int color) {
    pthread_mutex_lock(&lock); Obj *o = new_obj(O_PEN); o->style = style; o->width = width; o->color = color;
    pthread_mutex_unlock(&lock); return P2H(o);
}
int ExtCreatePen(int style, int width, const int *lb, int n, int styles) {
    pthread_mutex_lock(&lock); Obj *o = new_obj(O_PEN); o->ext = 1; o->style = style; o->width = width;
    o->color = lb ? lb[1] : 0; if (lb && lb[0] == 1) o->style = (style & ~0xF) | 5;
    pthread_mutex_unlock(&lock); return P2H(o);
}
int CreateSolidBrush(int color) {
    pthread_mutex_lock(&lock); Obj *o = new_obj(O_BRUSH); o->color = color; pthread_mutex_unlock(&lock); return P2H(o);
}
int CreateHatchBrush(int hatch, int color) {
    pthread_mutex_lock(&lock); Obj *o = new_obj(O_BRUSH); o->style = 2; o->hatch = hatch; o->color = color;
    pthread_mutex_unlock(&lock); return P2H(o);
}
static UI *bitmap_pixels(void *bmp, int *w, int *h) {   /* a GpBitmap's pixels as ARGB */
    UI bw = 0, bh = 0; BmpData bd;
    if (GdipGetImageWidth(bmp, &bw) || GdipGetImageHeight(bmp, &bh) || !bw || !bh) return NULL;
    int r[4] = {0, 0, bw, bh};
    if (GdipBitmapLockBits(bmp, r, 1, ARGB32, &bd)) return NULL;
    UI *pix = malloc((size_t)bw * bh * 4);
    for (UI y = 0; y < bh; y++) memcpy(pix + (size_t)y * bw, (BYTE *)bd.scan0 + (size_t)y * bd.stride, bw * 4);
    GdipBitmapUnlockBits(bmp, &bd); *w = bw; *h = bh;
    return pix;
}
int CreatePatternBrush(int hbmp) {
    int w, h, r = 0;
    pthread_mutex_lock(&lock);
    UI *pix = hbmp ? bitmap_pixels(H2P(hbmp), &w, &h) : NULL;
    if (pix) { Obj *o = new_obj(O_BRUSH); o->style = 3; o->pix = pix; o->pw = w; o->ph = h; r = P2H(o); }
    pthread_mutex_unlock(&lock);
    return r;
}
static void lfa_to_w(const LFA *a, LFW *w) {
    memcpy(w, a, 28); int l; uint16_t *f = u16(a->face, strnlen(a->face, 32), &l);
    memset(w->face, 0, sizeof w->face); memcpy(w->face, f, (l < 31 ? l : 31) * 2); free(f);
}
int CreateFontIndirectA(const LFA *lf) {
    pthread_mutex_lock(&lock); Obj *o = new_obj(O_FONT); lfa_to_w(lf, &o->lf); pthread_mutex_unlock(&lock); return P2H(o);
}
/* Font.ToHfont under Mono lends the Font's own GpFont*: GetObjectA notes it, and DeleteObject
 * leaves it to the Font. */
static void *lent_font;
int DeleteObject(int h) {
    pthread_mutex_lock(&lock);
    Obj *o = obj_of(h);
    if (o && o->stock < 0) {
        unbind(o);
        for (int i = 0; i < ndev; i++) drop_from(&devs[i]->s, o);
        reg_del(o); free(o->pix); free(o);
    } else if (h && H2P(h) == lent_font) lent_font = NULL;
    else if (!o && h && !reg_has(H2P(h))) GdipDisposeImage(H2P(h));
    pthread_mutex_unlock(&lock);
    return h != 0;
}
int SelectObject(int hdc, int h) {
    int prev = 0;
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); Obj *o = obj_of(h);
    if (d && d->kind == DC_MEM && (!o || o->type == O_BITMAP)) {
        prev = d->bmp ? P2H(d->bmp) : P2H(&stock[9]);
        d->bmp = o ? NULL : H2P(h);
    } else if (d && o) {
        Obj **slot = o->type == O_PEN ? &d->s.pen : o->type == O_BRUSH ? &d->s.brush : o->type == O_FONT ? &d->s.font : NULL;
        if (slot) {
            prev = P2H(*slot); *slot = o;
            if (d->kind == DC_REC) { int i = bind(d, o); rec_simple(d, EMR_SELECTOBJECT, 1, &i); }
        }
    }
    pthread_mutex_unlock(&lock);
    return prev;
}
int GetObjectA(int h, int size, void *out) {
    int r = 0;
    pthread_mutex_lock(&lock);
    Obj *o = obj_of(h);
    if (o && o->type == O_FONT && size >= (int)sizeof(LFA)) {
        LFA *a = out; memcpy(a, &o->lf, 28); memset(a->face, 0, 32);
        for (int i = 0; i < 31 && o->lf.face[i]; i++) a->face[i] = o->lf.face[i] < 128 ? o->lf.face[i] : '?';
        r = sizeof(LFA);
    } else if (!o && h && size == (int)sizeof(LFA)) {   /* a GpFont* from Font.ToHfont */
        if (!GdipGetLogFontA(H2P(h), scratch(), out)) { r = size; lent_font = H2P(h); }
    } else if (!o && h && size >= 28) {                 /* a GpBitmap* from Bitmap.GetHbitmap */
        UI w = 0, hh = 0; int *bm = out;
        if (!GdipGetImageWidth(H2P(h), &w) && !GdipGetImageHeight(H2P(h), &hh)) {
            memset(out, 0, size); bm[1] = w; bm[2] = hh; bm[3] = w * 4; bm[4] = 1; bm[5] = 32; r = size;
        }
    }
    pthread_mutex_unlock(&lock);
    return r;
}
int CreateCompatibleDC(int hdc) { DC *d; pthread_mutex_lock(&lock); int h = own_dc(DC_MEM, &d); pthread_mutex_unlock(&lock); return h; }
int DeleteDC(int hdc) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_MEM) { void *box = (BYTE *)d - offsetof(DcBox, dc); reg_del(box); free(box); }
    pthread_mutex_unlock(&lock);
    return hdc != 0;
}
int CopyImage(int h, int type, int w, int hh, int flags) { void *c = NULL; if (h) GdipCloneImage(H2P(h), &c); return P2H(c); }

/* ---- exported: attributes ---- */
static int set_attr(int hdc, int type, int v, size_t field) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); int old = 0;
    if (d) {
        int *f = (int *)((BYTE *)&d->s + field);
        old = *f; *f = v;
        if (d->kind == DC_REC) rec_simple(d, type, 1, &v);
    }
    pthread_mutex_unlock(&lock);
    return old;
}
#define FIELD(m) offsetof(DcState, m)
int SetTextColor(int hdc, int c) { return set_attr(hdc, EMR_SETTEXTCOLOR, c, FIELD(tc)); }
int SetBkColor(int hdc, int c) { return set_attr(hdc, EMR_SETBKCOLOR, c, FIELD(bc)); }
int SetBkMode(int hdc, int m) { return set_attr(hdc, EMR_SETBKMODE, m, FIELD(bkm)); }
int SetROP2(int hdc, int m) { return set_attr(hdc, EMR_SETROP2, m, FIELD(rop)); }
int SetPolyFillMode(int hdc, int m) { return set_attr(hdc, EMR_SETPOLYFILLMODE, m, FIELD(pfm)); }
int SetTextAlign(int hdc, int m) { return set_attr(hdc, EMR_SETTEXTALIGN, m, FIELD(ta)); }
int SetStretchBltMode(int hdc, int m) { return set_attr(hdc, EMR_SETSTRETCHBLTMODE, m, FIELD(sbm)); }
int SetMiterLimit(int hdc, float limit, int old) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d) { d->s.miter = limit; if (d->kind == DC_REC) { int v = (int)limit; rec_simple(d, EMR_SETMITERLIMIT, 1, &v); } }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}

/* ---- exported: figures ---- */
static int shape(int hdc, int type, int n, const int *v) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) {
        rec_simple(d, type, n, v);
        bound(d, v[0], v[1]); bound(d, v[2], v[3]);
        if (type == EMR_ARCTO) { float cx, cy, rx, ry; double a1, sw; arc_geom(v, &cx, &cy, &rx, &ry, &a1, &sw);
            d->s.cp.X = cx + rx * cos(a1 + sw); d->s.cp.Y = cy + ry * sin(a1 + sw); }
    } else if (d && d->kind == DC_DEV) dev_shape(d, type, v);
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int Rectangle(int hdc, int l, int t, int r, int b) { int v[4] = {l, t, r, b}; return shape(hdc, EMR_RECTANGLE, 4, v); }
int Ellipse(int hdc, int l, int t, int r, int b) { int v[4] = {l, t, r, b}; return shape(hdc, EMR_ELLIPSE, 4, v); }
int RoundRect(int hdc, int l, int t, int r, int b, int w, int h) { int v[6] = {l, t, r, b, w, h}; return shape(hdc, EMR_ROUNDRECT, 6, v); }
#define ARCFN(name, type) int name(int hdc, int l, int t, int r, int b, int x1, int y1, int x2, int y2) \
    { int v[8] = {l, t, r, b, x1, y1, x2, y2}; return shape(hdc, type, 8, v); }
ARCFN(Arc, EMR_ARC)
ARCFN(ArcTo, EMR_ARCTO)
ARCFN(Chord, EMR_CHORD)
ARCFN(Pie, EMR_PIE)

static int poly(int hdc, int type, const int *pt, int n) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) {
        rec_points(d, type, pt, n);
        if ((type == EMR_POLYLINETO || type == EMR_POLYBEZIERTO) && n > 0) { d->s.cp.X = pt[2 * n - 2]; d->s.cp.Y = pt[2 * n - 1]; }
    } else if (d && d->kind == DC_DEV) {
        PF *p = malloc((n > 0 ? n : 1) * sizeof *p);
        for (int i = 0; i < n; i++) { p[i].X = pt[2 * i]; p[i].Y = pt[2 * i + 1]; }
        dev_poly(d, type, p, n); free(p);
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int Polyline(int hdc, const int *pt, int n) { return poly(hdc, EMR_POLYLINE, pt, n); }
int PolylineTo(int hdc, const int *pt, int n) { return poly(hdc, EMR_POLYLINETO, pt, n); }
int Polygon(int hdc, const int *pt, int n) { return poly(hdc, EMR_POLYGON, pt, n); }
int PolyBezier(int hdc, const int *pt, int n) { return poly(hdc, EMR_POLYBEZIER, pt, n); }
int PolyBezierTo(int hdc, const int *pt, int n) { return poly(hdc, EMR_POLYBEZIERTO, pt, n); }

int MoveToEx(int hdc, int x, int y, int old) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && old) { int *o = H2P(old); o[0] = d->s.cp.X; o[1] = d->s.cp.Y; }
    if (d && d->kind == DC_REC) { int v[2] = {x, y}; rec_simple(d, EMR_MOVETOEX, 2, v); d->s.cp.X = x; d->s.cp.Y = y; }
    else if (d) dev_moveto(d, x, y);
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int LineTo(int hdc, int x, int y) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) { int v[2] = {x, y}; rec_simple(d, EMR_LINETO, 2, v); bound(d, d->s.cp.X, d->s.cp.Y); bound(d, x, y); d->s.cp.X = x; d->s.cp.Y = y; }
    else if (d && d->kind == DC_DEV) dev_lineto(d, x, y);
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int SetPixel(int hdc, int x, int y, int c) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) { int v[3] = {x, y, c}; rec_simple(d, EMR_SETPIXELV, 3, v); bound(d, x, y); }
    pthread_mutex_unlock(&lock);
    return c;
}
int ExtFloodFill(int hdc, int x, int y, int c, int mode) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) { int v[4] = {x, y, c, mode}; rec_simple(d, EMR_EXTFLOODFILL, 4, v); }
    pthread_mutex_unlock(&lock);
    return d && d->kind == DC_REC;
}
int GdiComment(int hdc, int size, const void *data) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) { BYTE *p = rec(d, EMR_GDICOMMENT, 12 + size); W32(p, 8, size); memcpy(p + 12, data, size); }
    pthread_mutex_unlock(&lock);
    return d && d->kind == DC_REC;
}
int FillRect(int hdc, const int *rc, int hbr) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); Obj *o = obj_of(hbr);
    if (d && d->kind == DC_REC && o) {
        Obj *prev = d->s.brush; int i = bind(d, o);
        rec_simple(d, EMR_SELECTOBJECT, 1, &i);
        BYTE *p = rec(d, EMR_BITBLT, 100);
        W32(p, 8, rc[0]); W32(p, 12, rc[1]); W32(p, 16, rc[2] - 1); W32(p, 20, rc[3] - 1);
        W32(p, 24, rc[0]); W32(p, 28, rc[1]); W32(p, 32, rc[2] - rc[0]); W32(p, 36, rc[3] - rc[1]); W32(p, 40, 0xF00021);
        W32(p, 52, 0x3F800000); W32(p, 64, 0x3F800000);
        bound(d, rc[0], rc[1]); bound(d, rc[2] - 1, rc[3] - 1);
        i = bind(d, prev); rec_simple(d, EMR_SELECTOBJECT, 1, &i);
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int StretchBlt(int hdc, int x, int y, int w, int h, int src, int sx, int sy, int sw, int sh, int rop) {
    int ok = 0, bw, bh;
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc), *s = dc_of(src);
    UI *pix = d && d->kind == DC_REC && s && s->kind == DC_MEM && s->bmp ? bitmap_pixels(s->bmp, &bw, &bh) : NULL;
    if (pix) {
        int bits = bw * bh * 4;
        BYTE *p = rec(d, EMR_STRETCHDIBITS, 80 + 40 + bits);
        W32(p, 8, x); W32(p, 12, y); W32(p, 16, x + w - 1); W32(p, 20, y + h - 1);
        W32(p, 24, x); W32(p, 28, y); W32(p, 32, sx); W32(p, 36, bh - sy - sh); W32(p, 40, sw); W32(p, 44, sh);
        W32(p, 48, 80); W32(p, 52, 40); W32(p, 56, 120); W32(p, 60, bits); W32(p, 68, rop); W32(p, 72, w); W32(p, 76, h);
        put_dib(p, 80, bw, bh, pix);
        bound(d, x, y); bound(d, x + w - 1, y + h - 1);
        free(pix); ok = 1;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

/* ---- exported: paths and clipping ---- */
static int path_op(int hdc, int type, int arg) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d && d->kind == DC_REC) {
        if (type == EMR_FILLPATH || type == EMR_STROKEPATH || type == EMR_STROKEANDFILLPATH) {
            BYTE *p = rec(d, type, 24); RC b = d->hasbnd ? d->bnd : (RC){0, 0, -1, -1};
            W32(p, 8, b.l); W32(p, 12, b.t); W32(p, 16, b.r); W32(p, 20, b.b);
        } else if (type == EMR_SELECTCLIPPATH || type == EMR_EXTSELECTCLIPRGN) {
            int v[2] = {type == EMR_SELECTCLIPPATH ? arg : 0, 5}; rec_simple(d, type, type == EMR_SELECTCLIPPATH ? 1 : 2, v);
        } else rec(d, type, 8);
    } else if (d && d->kind == DC_DEV) {
        if (type == EMR_BEGINPATH) { path_free(&d->path); d->inpath = 1; }
        else if (type == EMR_ENDPATH) d->inpath = 0;
        else if (type == EMR_CLOSEFIGURE) path_close(&d->path);
        else if (type == EMR_FLATTENPATH) {
            Path f = {0}; Path *p = &d->path;
            for (int i = 0; i < p->n; i++) {
                if ((p->t[i] & ~PT_CLOSE) != PT_BEZ || i + 2 >= p->n || !i) { path_add(&f, p->p[i].X, p->p[i].Y, p->t[i]); continue; }
                PF a = p->p[i - 1], b = p->p[i], c = p->p[i + 1], e = p->p[i + 2];
                for (int k = 1; k <= 8; k++) {
                    float t = k / 8.0f, u = 1 - t;
                    path_add(&f, u * u * u * a.X + 3 * u * u * t * b.X + 3 * u * t * t * c.X + t * t * t * e.X,
                             u * u * u * a.Y + 3 * u * u * t * b.Y + 3 * u * t * t * c.Y + t * t * t * e.Y,
                             PT_LINE | (k == 8 ? p->t[i + 2] & PT_CLOSE : 0));
                }
                i += 2;
            }
            path_free(p); *p = f;
        } else if (type != EMR_EXTSELECTCLIPRGN) path_free(&d->path);
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int BeginPath(int hdc) { return path_op(hdc, EMR_BEGINPATH, 0); }
int EndPath(int hdc) { return path_op(hdc, EMR_ENDPATH, 0); }
int CloseFigure(int hdc) { return path_op(hdc, EMR_CLOSEFIGURE, 0); }
int FlattenPath(int hdc) { return path_op(hdc, EMR_FLATTENPATH, 0); }
int StrokePath(int hdc) { return path_op(hdc, EMR_STROKEPATH, 0); }
int FillPath(int hdc) { return path_op(hdc, EMR_FILLPATH, 0); }
int StrokeAndFillPath(int hdc) { return path_op(hdc, EMR_STROKEANDFILLPATH, 0); }
int SelectClipPath(int hdc, int mode) { return path_op(hdc, EMR_SELECTCLIPPATH, mode); }
int SelectClipRgn(int hdc, int rgn) { return path_op(hdc, EMR_EXTSELECTCLIPRGN, rgn) ? 1 : 0; }
int GetPath(int hdc, int *pts, BYTE *types, int size) {
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); int n = d && d->kind == DC_DEV && !d->inpath ? d->path.n : -1;
    if (n > 0 && size > 0) {
        if (size < n) n = -1;
        else for (int i = 0; i < n; i++) { pts[2 * i] = lrintf(d->path.p[i].X); pts[2 * i + 1] = lrintf(d->path.p[i].Y); types[i] = d->path.t[i]; }
    }
    pthread_mutex_unlock(&lock);
    return n;
}

/* ---- exported: text ---- */
int lstrlenA(const char *s) { return s ? strlen(s) : 0; }
int TextOutA(int hdc, int x, int y, const char *s, int n) {
    int l;
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); uint16_t *w = u16(s, n, &l);
    if (d && d->kind == DC_REC) {
        Fnt f; fnt_open(d->s.font, &f);
        int size = 76 + ((l * 2 + 3) & ~3) + l * 4;
        BYTE *p = rec(d, EMR_EXTTEXTOUTW, size);
        float tw = 0, sc = 1;
        W32(p, 24, 1); *(float *)(p + 28) = sc; *(float *)(p + 32) = sc;
        W32(p, 36, x); W32(p, 40, y); W32(p, 44, l); W32(p, 48, 76); W32(p, 56, 0); W32(p, 60, 0); W32(p, 64, -1); W32(p, 68, -1);
        W32(p, 72, 76 + ((l * 2 + 3) & ~3));
        memcpy(p + 76, w, l * 2);
        for (int i = 0; i < l; i++) { float cw = text_width(NULL, &f, w + i, 1); W32(p, R32(p, 72) + 4 * i, lrintf(cw)); tw += cw; }
        int ta = d->s.ta, bx = (ta & 6) == 2 ? x - tw : (ta & 6) == 6 ? x - tw / 2 : x;
        int by = (ta & 24) == 24 ? y - f.asc : (ta & 8) ? y - f.asc - f.desc : y;
        W32(p, 8, bx); W32(p, 12, by); W32(p, 16, bx + tw); W32(p, 20, by + f.asc + f.desc);
        bound(d, bx, by); bound(d, bx + tw, by + f.asc + f.desc);
        fnt_close(&f);
    } else if (d && d->kind == DC_DEV) dev_text(d, x, y, w, l);
    free(w);
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
static void *dc_graphics(int hdc, int *own) {   /* a Graphics to measure with */
    void *g = NULL; DC *d = dc_of(hdc); *own = 0;
    if (d && d->kind == DC_DEV && !GdipCreateFromHDC(H2P(hdc), &g)) *own = 1;
    return g ? g : scratch();
}
int GetTextExtentPoint32A(int hdc, const char *s, int n, int *size) {
    int l, own;
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc); uint16_t *w = u16(s, n, &l);
    if (d) {
        Fnt f; fnt_open(d->s.font, &f); void *g = dc_graphics(hdc, &own);
        size[0] = lrintf(text_width(g, &f, w, l)); size[1] = lrintf(f.asc + f.desc);
        if (own) GdipDeleteGraphics(g);
        fnt_close(&f);
    }
    free(w);
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
typedef struct { int32_t h, asc, desc, il, el, ave, max, weight, over, dax, day; BYTE first, last, def, brk, it, ul, so, pf, cs; } TMA;
int GetTextMetricsA(int hdc, TMA *tm) {
    int own;
    pthread_mutex_lock(&lock);
    DC *d = dc_of(hdc);
    if (d) {
        Fnt f; fnt_open(d->s.font, &f); void *g = dc_graphics(hdc, &own); uint16_t x = 'x', W = 'W';
        memset(tm, 0, sizeof *tm);
        tm->asc = lrintf(f.asc); tm->desc = lrintf(f.desc); tm->h = tm->asc + tm->desc;
        tm->il = tm->h - lrintf(f.em); tm->el = lrintf(f.line) - tm->h; if (tm->el < 0) tm->el = 0;
        tm->ave = lrintf(text_width(g, &f, &x, 1)); tm->max = lrintf(text_width(g, &f, &W, 1));
        tm->weight = d->s.font->lf.weight; tm->dax = tm->day = 96;
        tm->first = 32; tm->last = 255; tm->def = 31; tm->brk = 32;
        tm->it = d->s.font->lf.it; tm->ul = d->s.font->lf.ul; tm->so = d->s.font->lf.so; tm->pf = 0x26;
        if (own) GdipDeleteGraphics(g);
        fnt_close(&f);
    }
    pthread_mutex_unlock(&lock);
    return d != NULL;
}
int GetDeviceCaps(int hdc, int i) {
    float dpi = 96; int own;
    if (i == 88 || i == 90) {
        pthread_mutex_lock(&lock);
        void *g = dc_graphics(hdc, &own);
        if (own) { if (i == 88) GdipGetDpiX(g, &dpi); else GdipGetDpiY(g, &dpi); GdipDeleteGraphics(g); }
        pthread_mutex_unlock(&lock);
        return lrintf(dpi);
    }
    switch (i) { case 4: return MM_X; case 6: return MM_Y; case 8: return RES_X; case 10: return RES_Y;
                 case 12: return 32; case 14: return 1; }
    return 0;
}

/* ---- user32: windows and the clipboard on X ---- */
/* The X connection of Mono's Windows Forms (XplatUIX11.DisplayHandle), read through the Mono
 * runtime, so that a border drawn here reaches the X server after the one Mono drew before
 * WM_NCPAINT; a connection of its own where there is none. */
static Display *dpy;
static Display *x_display(void) {
    void *(*image)(const char *) = dlsym(RTLD_DEFAULT, "mono_image_loaded");
    void *(*klass)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*field)(void *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_get_field_from_name");
    void *(*vtable)(void *, void *) = dlsym(RTLD_DEFAULT, "mono_class_vtable");
    void *(*domain)(void) = dlsym(RTLD_DEFAULT, "mono_domain_get");
    void (*get)(void *, void *, void *) = dlsym(RTLD_DEFAULT, "mono_field_static_get_value");
    void *img, *c, *f, *vt;
    if (dpy) return dpy;
    if (image && klass && field && vtable && domain && get && (img = image("System.Windows.Forms")) &&
        (c = klass(img, "System.Windows.Forms", "XplatUIX11")) && (f = field(c, "DisplayHandle")) &&
        (vt = vtable(domain(), c)))
        get(vt, f, &dpy);
    if (!dpy) dpy = XOpenDisplay(NULL);
    return dpy;
}
int GetWindowDC(int hwnd) {
    void *g = NULL;
    pthread_mutex_lock(&lock);
    Window root, parent = 0, *kids = NULL; UI n;
    if (x_display() && XQueryTree(dpy, (Window)(UI)hwnd, &root, &parent, &kids, &n) && parent)
        GdipCreateFromXDrawable_linux(parent, dpy, &g);
    if (kids) XFree(kids);
    pthread_mutex_unlock(&lock);
    return P2H(g);
}
int ReleaseDC(int hwnd, int hdc) {
    pthread_mutex_lock(&lock);
    if (hdc) GdipDeleteGraphics(H2P(hdc));
    if (dpy) XFlush(dpy);
    pthread_mutex_unlock(&lock);
    return hdc != 0;
}
/* A window handle of Mono's X11 driver is the client window; its parent holds the border. A
 * form's client window runs on past its parent by the frame that Mono counts in the form's Size:
 * the client area is the part inside the parent. */
int GetClientRect(int hwnd, int *rc) {
    Window root, parent = 0, *kids = NULL, win = (Window)(UI)hwnd; int x, y, px, py; UI w = 0, h = 0, pw, ph, bw, depth, n, ok = 0;
    pthread_mutex_lock(&lock);
    x_display();
    if (dpy && XGetGeometry(dpy, win, &root, &x, &y, &w, &h, &bw, &depth)) ok = 1;
    if (ok && XQueryTree(dpy, win, &root, &parent, &kids, &n) && parent && parent != root &&
        XGetGeometry(dpy, parent, &root, &px, &py, &pw, &ph, &bw, &depth)) { w = fmin(w, (int)pw - x); h = fmin(h, (int)ph - y); }
    if (kids) XFree(kids);
    rc[0] = rc[1] = 0; rc[2] = w; rc[3] = h;
    pthread_mutex_unlock(&lock);
    return ok;
}

static int clip_open, clip_h;          /* the handle the clipboard owns */
static BYTE *clip_b; static int clip_n;
static pthread_mutex_t clip_lock = PTHREAD_MUTEX_INITIALIZER;
static int clip_gen;
static void *clip_serve(void *arg) {
    int gen = (int)(intptr_t)arg;
    Display *x = XOpenDisplay(NULL);
    if (!x) return NULL;
    Window w = XCreateSimpleWindow(x, DefaultRootWindow(x), 0, 0, 1, 1, 0, 0, 0);
    Atom clip = XInternAtom(x, "CLIPBOARD", False), targets = XInternAtom(x, "TARGETS", False);
    Atom emf = XInternAtom(x, "image/x-emf", False);
    XSetSelectionOwner(x, clip, w, CurrentTime); XFlush(x);
    for (;;) {
        XEvent ev; XNextEvent(x, &ev);
        if (ev.type == SelectionClear) break;
        if (ev.type != SelectionRequest) continue;
        XSelectionRequestEvent *rq = &ev.xselectionrequest;
        XSelectionEvent se = {SelectionNotify, 0, True, rq->display, rq->requestor, rq->selection, rq->target, None, rq->time};
        Atom prop = rq->property ? rq->property : rq->target;
        pthread_mutex_lock(&clip_lock);
        if (gen != clip_gen) { pthread_mutex_unlock(&clip_lock); break; }
        if (rq->target == targets) {
            Atom t[2] = {targets, emf};
            XChangeProperty(x, rq->requestor, prop, XA_ATOM, 32, PropModeReplace, (BYTE *)t, 2); se.property = prop;
        } else if (rq->target == emf && clip_b) {
            XChangeProperty(x, rq->requestor, prop, emf, 8, PropModeReplace, clip_b, clip_n); se.property = prop;
        }
        pthread_mutex_unlock(&clip_lock);
        XSendEvent(x, rq->requestor, False, 0, (XEvent *)&se); XFlush(x);
    }
    XDestroyWindow(x, w); XCloseDisplay(x);
    return NULL;
}
int OpenClipboard(int hwnd) { if (clip_open) return 0; clip_open = 1; return 1; }
int CloseClipboard(void) { int was = clip_open; clip_open = 0; return was; }
int EmptyClipboard(void) {
    if (!clip_open) return 0;
    pthread_mutex_lock(&clip_lock);
    if (clip_h) DeleteEnhMetaFile(clip_h);
    free(clip_b); clip_b = NULL; clip_h = 0; clip_gen++;
    pthread_mutex_unlock(&clip_lock);
    return 1;
}
int SetClipboardData(int fmt, int h) {
    int n; pthread_t t;
    if (!clip_open || fmt != 14 || !h) return 0;
    pthread_mutex_lock(&lock);
    BYTE *b = emf_bytes(h, &n);
    pthread_mutex_unlock(&lock);
    if (!b) return 0;
    pthread_mutex_lock(&clip_lock);
    if (clip_h) DeleteEnhMetaFile(clip_h);
    free(clip_b); clip_b = b; clip_n = n; clip_h = h; int gen = ++clip_gen;
    pthread_mutex_unlock(&clip_lock);
    if (pthread_create(&t, NULL, clip_serve, (void *)(intptr_t)gen) == 0) pthread_detach(t);
    return h;
}

/* ---- kernel32 ---- */
void RtlMoveMemory(void *dst, int src, short n) { if (dst && src && n > 0) memmove(dst, H2P(src), n); }
