/* Stand-in for gdi32.dll, which Mono does not have; the one file of the project not in Visual Basic,
   because a P/Invoke reaches only native code. OzTNLV.dll.config maps gdi32.dll to it. It makes the five
   calls OzTNLV uses work on libgdiplus's own handles, which are what Mono hands the code:
   Graphics.GetHdc() returns the GpGraphics (busy until ReleaseHdc), Bitmap.GetHbitmap() a new GpBitmap. */
#include <stddef.h>

extern int GdipGetDC(void *graphics, void **hdc);
extern int GdipReleaseDC(void *graphics, void *hdc);
extern int GdipSetInterpolationMode(void *graphics, int mode);
extern int GdipDrawImageRectRectI(void *graphics, void *image, int dx, int dy, int dw, int dh,
                                  int sx, int sy, int sw, int sh, int unit, void *attributes,
                                  void *abort, void *data);
extern int GdipDisposeImage(void *image);

#define SLOTS 64
static void *dcs[SLOTS], *objs[SLOTS]; /* the bitmap selected into each DC */

static int slot(void *dc, int add)
{
    int i, empty = -1;
    for (i = 0; i < SLOTS; i++) {
        if (dcs[i] == dc) return i;
        if (!dcs[i] && empty < 0) empty = i;
    }
    if (add && empty >= 0) dcs[empty] = dc;
    return add ? empty : -1;
}

void *SelectObject(void *dc, void *obj)
{
    int i = slot(dc, 1);
    void *old;
    if (i < 0) return NULL;
    old = objs[i];
    objs[i] = obj;
    if (!obj) dcs[i] = NULL; /* the DC's own (none) is back: the slot is free */
    return old;
}

int DeleteObject(void *obj) { return obj && GdipDisposeImage(obj) == 0; }

/* The DC is the Graphics itself, busy while the code holds it: release it around the call, then take it
   again so that the code's own ReleaseHdc still matches. */
int SetStretchBltMode(void *dc, int mode)
{
    void *again;
    GdipReleaseDC(dc, dc);
    if (mode == 3) GdipSetInterpolationMode(dc, 5); /* COLORONCOLOR: nearest neighbour */
    GdipGetDC(dc, &again);
    return 1;
}

int StretchBlt(void *dc, int x, int y, int w, int h, void *src, int sx, int sy, int sw, int sh, int rop)
{
    int i = slot(src, 0), status;
    void *again;
    if (i < 0 || !objs[i]) return 0;
    GdipReleaseDC(dc, dc);
    status = GdipDrawImageRectRectI(dc, objs[i], x, y, w, h, sx, sy, sw, sh, 2 /* pixels */, NULL, NULL, NULL);
    GdipGetDC(dc, &again);
    return status == 0;
}

int BitBlt(void *dc, int x, int y, int w, int h, void *src, int sx, int sy, int rop)
{
    return StretchBlt(dc, x, y, w, h, src, sx, sy, w, h, rop);
}
