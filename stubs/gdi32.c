/* Stand-in for the Windows DLL gdi32 on Linux under Mono: GetPixel only, the one member that
 * ImageAreaSelect calls. Under Mono, Graphics.GetHdc hands out libgdiplus's own graphics object,
 * which begins with "int backend; cairo_t *ct;" (libgdiplus, src/graphics-private.h). The pixel
 * is read from the target surface of that cairo context. The library's build compiles this file
 * to libgdi32.so, and ImageAreaSelectionTest.dll.config maps gdi32 to it. */
#include <cairo.h>
#include <stdint.h>

typedef struct {
    int backend;
    cairo_t *ct;
} gdiplus_graphics_start;

/* Returns the colour of pixel (x, y) as a COLORREF, 0x00BBGGRR, or CLR_INVALID (0xFFFFFFFF)
 * outside the surface, as gdi32 does. */
uint32_t GetPixel(gdiplus_graphics_start *hdc, int x, int y)
{
    cairo_surface_t *target = cairo_get_target(hdc->ct);
    cairo_rectangle_int_t one = { x, y, 1, 1 };
    cairo_surface_t *image;
    uint32_t colorref = 0xFFFFFFFF;

    cairo_surface_flush(target);
    image = cairo_surface_map_to_image(target, &one);
    if (cairo_surface_status(image) == CAIRO_STATUS_SUCCESS) {
        /* cairo's ARGB32 and RGB24 pixels are 0xAARRGGBB in native byte order. */
        uint32_t argb = *(uint32_t *)cairo_image_surface_get_data(image);
        colorref = (argb >> 16 & 0xFF) | (argb & 0xFF00) | (argb & 0xFF) << 16;
        cairo_surface_unmap_image(target, image);
    } else {
        /* Unmapping an error image would put the target itself in error. */
        cairo_surface_destroy(image);
    }
    return colorref;
}
