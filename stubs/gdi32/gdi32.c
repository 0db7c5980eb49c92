/* Stands in for gdi32.dll, the Windows GDI library, under Mono: the five functions that GDI.vb
 * declares, done with libgdiplus. Under Mono, Graphics.GetHdc() hands out the GpGraphics itself
 * (and marks it busy), and Bitmap.GetHbitmap() a GpBitmap. A memory DC here only remembers the
 * bitmap selected into it. */
#include <stdlib.h>

typedef struct { void *selected; } MemoryDC;

int GdipGetDC(void *graphics, void **hdc);
int GdipReleaseDC(void *graphics, void *hdc);
int GdipDrawImageRectRectI(void *graphics, void *image, int dstx, int dsty, int dstwidth, int dstheight,
                           int srcx, int srcy, int srcwidth, int srcheight, int srcUnit,
                           const void *imageAttributes, void *callback, void *callbackData);
int GdipDisposeImage(void *image);

#define UnitPixel 2

void *CreateCompatibleDC(void *hdc)
{
    return calloc(1, sizeof(MemoryDC));
}

/* Selects a bitmap into a memory DC and returns the one selected before. */
void *SelectObject(void *hdc, void *object)
{
    MemoryDC *dc = hdc;
    void *previous = dc->selected;
    dc->selected = object;
    return previous;
}

/* Draws the source DC's bitmap, from (xSrc, ySrc), at (x, y) on the target graphics. The target
 * is busy while its HDC is out, so it is released for the draw and taken again after it. */
int BitBlt(void *hdc, int x, int y, int cx, int cy, void *hdcSrc, int xSrc, int ySrc, unsigned int rop)
{
    MemoryDC *src = hdcSrc;
    void *again;
    int status;
    if (!src || !src->selected)
        return 0;
    GdipReleaseDC(hdc, hdc);
    status = GdipDrawImageRectRectI(hdc, src->selected, x, y, cx, cy, xSrc, ySrc, cx, cy, UnitPixel, NULL, NULL, NULL);
    GdipGetDC(hdc, &again);
    return status == 0;
}

int DeleteObject(void *object)
{
    return object && GdipDisposeImage(object) == 0;
}

int DeleteDC(void *hdc)
{
    free(hdc);
    return 1;
}
