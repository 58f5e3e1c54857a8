/* Stand-in for Windows' kernel32.dll, with only LoadLibraryEx, which CutSimPaletteControl calls to
 * load the CutSim engine. The UTF-16 path has its backslashes turned to slashes and is dlopen'ed.
 * Mono reaches it through the dllmap in elvaRio.dll.config. Windows can't be had here. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdlib.h>

void *LoadLibraryExW(const uint16_t *path, void *file, uint32_t flags)
{
    char buf[4096];
    size_t n = 0;
    (void)file; (void)flags;
    for (; path && path[n] && n < sizeof buf - 1; n++)
        buf[n] = path[n] == '\\' ? '/' : (char)path[n];   /* paths here are ASCII */
    buf[n] = 0;
    return dlopen(buf, RTLD_NOW | RTLD_GLOBAL);
}

void *LoadLibraryEx(const uint16_t *path, void *file, uint32_t flags)
{
    return LoadLibraryExW(path, file, flags);
}
