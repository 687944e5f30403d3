/* Stand-in for the Windows gdi32 DLL, which is not on this machine: CreateRoundRectRgn and
 * DeleteObject. Mono's Region.FromHrgn copies the handle as one of libgdiplus's own regions, so
 * the rectangle with rounded corners of the given ellipse size is built with libgdiplus's flat
 * API, and DeleteObject frees such a region. */
#include <dlfcn.h>
#include <stddef.h>

typedef int (*create_path_fn)(int, void **);
typedef int (*path_fn)(void *);
typedef int (*add_arc_fn)(void *, float, float, float, float, float, float);
typedef int (*add_rect_fn)(void *, float, float, float, float);
typedef int (*create_region_fn)(void *, void **);

void *CreateRoundRectRgn(int left, int top, int right, int bottom, int ellipse_width, int ellipse_height)
{
    void *lib = dlopen("libgdiplus.so.0", RTLD_LAZY);
    if (!lib)
        return NULL;
    create_path_fn create_path = (create_path_fn)dlsym(lib, "GdipCreatePath");
    add_arc_fn add_arc = (add_arc_fn)dlsym(lib, "GdipAddPathArc");
    add_rect_fn add_rect = (add_rect_fn)dlsym(lib, "GdipAddPathRectangle");
    path_fn close_figure = (path_fn)dlsym(lib, "GdipClosePathFigure");
    path_fn delete_path = (path_fn)dlsym(lib, "GdipDeletePath");
    create_region_fn create_region = (create_region_fn)dlsym(lib, "GdipCreateRegionPath");

    float x = left, y = top, w = right - left, h = bottom - top;
    float ew = ellipse_width < w ? ellipse_width : w, eh = ellipse_height < h ? ellipse_height : h;
    void *path = NULL, *region = NULL;
    create_path(0, &path);
    if (ew > 0 && eh > 0) {
        add_arc(path, x, y, ew, eh, 180, 90);
        add_arc(path, x + w - ew, y, ew, eh, 270, 90);
        add_arc(path, x + w - ew, y + h - eh, ew, eh, 0, 90);
        add_arc(path, x, y + h - eh, ew, eh, 90, 90);
        close_figure(path);
    } else {
        add_rect(path, x, y, w, h);
    }
    create_region(path, &region);
    delete_path(path);
    return region;
}

int DeleteObject(void *region)
{
    void *lib = dlopen("libgdiplus.so.0", RTLD_LAZY);
    path_fn delete_region = lib ? (path_fn)dlsym(lib, "GdipDeleteRegion") : NULL;
    return delete_region != NULL && delete_region(region) == 0;
}
