/*
 * Stand-in for the few Windows gdi32.dll and uxtheme.dll calls that ZenleLio makes and Mono lacks.
 * Under Mono an HRGN is a libgdiplus GpRegion and the HDC from Graphics.GetHdc is the GpGraphics,
 * so regions and brushes are built and painted with libgdiplus. ZenleLio.dll.config maps
 * gdi32.dll and uxtheme.dll here on machines that are not Windows.
 */
#include <stdlib.h>

typedef void GpPath, GpRegion, GpBrush, GpGraphics;
typedef struct { int X, Y; } GpPoint;
typedef int BOOL;

extern int GdipCreatePath(int fillMode, GpPath **path);
extern int GdipDeletePath(GpPath *path);
extern int GdipAddPathArcI(GpPath *path, int x, int y, int w, int h, float start, float sweep);
extern int GdipAddPathRectangleI(GpPath *path, int x, int y, int w, int h);
extern int GdipAddPathPolygonI(GpPath *path, const GpPoint *points, int count);
extern int GdipClosePathFigure(GpPath *path);
extern int GdipCreateRegionPath(GpPath *path, GpRegion **region);
extern int GdipCloneRegion(GpRegion *region, GpRegion **clone);
extern int GdipCombineRegionRegion(GpRegion *region, GpRegion *other, int mode);
extern int GdipTranslateRegionI(GpRegion *region, int dx, int dy);
extern int GdipDeleteRegion(GpRegion *region);
extern int GdipCreateSolidFill(unsigned int argb, GpBrush **brush);
extern int GdipDeleteBrush(GpBrush *brush);
extern int GdipFillRegion(GpGraphics *graphics, GpBrush *brush, GpRegion *region);

enum { KIND_REGION = 1, KIND_BRUSH = 2 };
enum { COMBINE_REPLACE = 0, COMBINE_INTERSECT = 1, COMBINE_UNION = 2, COMBINE_XOR = 3, COMBINE_EXCLUDE = 4 };

/* The handles made here; DeleteObject frees only these. */
static struct { void *handle; int kind; } *made;
static int made_count, made_capacity;

static void *remember(void *handle, int kind)
{
    if (!handle) return NULL;
    if (made_count == made_capacity) {
        made_capacity = made_capacity ? made_capacity * 2 : 64;
        made = realloc(made, made_capacity * sizeof *made);
    }
    made[made_count].handle = handle;
    made[made_count].kind = kind;
    made_count++;
    return handle;
}

static void *region_from_path(GpPath *path)
{
    GpRegion *region = NULL;
    GdipCreateRegionPath(path, &region);
    GdipDeletePath(path);
    return remember(region, KIND_REGION);
}

void *CreateRoundRectRgn(int left, int top, int right, int bottom, int ellipseWidth, int ellipseHeight)
{
    GpPath *path = NULL;
    int w = right - left, h = bottom - top;
    if (w <= 0 || h <= 0 || GdipCreatePath(0, &path) != 0) return NULL;
    if (ellipseWidth > w) ellipseWidth = w;
    if (ellipseHeight > h) ellipseHeight = h;
    if (ellipseWidth < 2 || ellipseHeight < 2) {
        GdipAddPathRectangleI(path, left, top, w, h);
    } else {
        GdipAddPathArcI(path, left, top, ellipseWidth, ellipseHeight, 180, 90);
        GdipAddPathArcI(path, right - ellipseWidth, top, ellipseWidth, ellipseHeight, 270, 90);
        GdipAddPathArcI(path, right - ellipseWidth, bottom - ellipseHeight, ellipseWidth, ellipseHeight, 0, 90);
        GdipAddPathArcI(path, left, bottom - ellipseHeight, ellipseWidth, ellipseHeight, 90, 90);
        GdipClosePathFigure(path);
    }
    return region_from_path(path);
}

/* Polygon fill modes: ALTERNATE 1 and WINDING 2 in GDI, 0 and 1 in GDI+. */
void *CreatePolygonRgn(const GpPoint *points, int count, int fillMode)
{
    GpPath *path = NULL;
    if (count < 3 || GdipCreatePath(fillMode == 2 ? 1 : 0, &path) != 0) return NULL;
    GdipAddPathPolygonI(path, points, count);
    return region_from_path(path);
}

/* Modes: RGN_AND 1, RGN_OR 2, RGN_XOR 3, RGN_DIFF 4, RGN_COPY 5. Returns COMPLEXREGION or ERROR. */
int CombineRgn(GpRegion *dest, GpRegion *src1, GpRegion *src2, int mode)
{
    static const int modes[] = { -1, COMBINE_INTERSECT, COMBINE_UNION, COMBINE_XOR, COMBINE_EXCLUDE };
    if (!dest || !src1 || mode < 1 || mode > 5) return 0;
    if (GdipCombineRegionRegion(dest, src1, COMBINE_REPLACE) != 0) return 0;
    if (mode != 5 && (!src2 || GdipCombineRegionRegion(dest, src2, modes[mode]) != 0)) return 0;
    return 3;
}

/* A GDI COLORREF is 0x00BBGGRR; the brush is opaque. */
void *CreateSolidBrush(unsigned int colorref)
{
    GpBrush *brush = NULL;
    unsigned int argb = 0xFF000000u | ((colorref & 0xFF) << 16) | (colorref & 0xFF00) | ((colorref >> 16) & 0xFF);
    GdipCreateSolidFill(argb, &brush);
    return remember(brush, KIND_BRUSH);
}

BOOL FillRgn(GpGraphics *hdc, GpRegion *region, GpBrush *brush)
{
    return hdc && region && brush && GdipFillRegion(hdc, brush, region) == 0;
}

/* Paints the band of the region that lies within width by height of its edge. */
BOOL FrameRgn(GpGraphics *hdc, GpRegion *region, GpBrush *brush, int width, int height)
{
    static const int shifts[4][2] = { { 1, 0 }, { -1, 0 }, { 0, 1 }, { 0, -1 } };
    GpRegion *inner = NULL, *band = NULL;
    BOOL ok = 0;
    int i;
    if (!hdc || !region || !brush || GdipCloneRegion(region, &inner) != 0) return 0;
    for (i = 0; i < 4; i++) {
        GpRegion *moved = NULL;
        if (GdipCloneRegion(region, &moved) != 0) break;
        GdipTranslateRegionI(moved, shifts[i][0] * width, shifts[i][1] * height);
        GdipCombineRegionRegion(inner, moved, COMBINE_INTERSECT);
        GdipDeleteRegion(moved);
    }
    if (i == 4 && GdipCloneRegion(region, &band) == 0) {
        GdipCombineRegionRegion(band, inner, COMBINE_EXCLUDE);
        ok = GdipFillRegion(hdc, brush, band) == 0;
        GdipDeleteRegion(band);
    }
    GdipDeleteRegion(inner);
    return ok;
}

BOOL DeleteObject(void *handle)
{
    int i;
    for (i = 0; i < made_count; i++) {
        if (made[i].handle != handle) continue;
        if (made[i].kind == KIND_REGION) GdipDeleteRegion(handle);
        else GdipDeleteBrush(handle);
        made[i] = made[--made_count];
        return 1;
    }
    return 0;
}

/* Visual styles do not exist here, so there is no theme to turn off: S_OK. */
int SetWindowTheme(void *hwnd, const void *subAppName, const void *subIdList)
{
    return 0;
}
