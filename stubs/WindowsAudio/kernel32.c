/* Stand-in for kernel32.dll: LoadLibraryW, GetProcAddress and FreeLibrary over dlopen, dlsym
   and dlclose, so that GaldeLio.Smx5 runs under Mono off Windows. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdlib.h>

void *LoadLibraryW(const uint16_t *name)
{
    size_t n = 0, i, o = 0;
    char *utf8;
    void *handle;

    while (name[n]) n++;
    utf8 = malloc(n * 3 + 1);
    if (!utf8) return NULL;
    for (i = 0; i < n; i++) {
        uint16_t c = name[i];
        if (c < 0x80) {
            utf8[o++] = (char)c;
        } else if (c < 0x800) {
            utf8[o++] = (char)(0xC0 | (c >> 6));
            utf8[o++] = (char)(0x80 | (c & 0x3F));
        } else {
            utf8[o++] = (char)(0xE0 | (c >> 12));
            utf8[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            utf8[o++] = (char)(0x80 | (c & 0x3F));
        }
    }
    utf8[o] = 0;
    handle = dlopen(utf8, RTLD_NOW);
    free(utf8);
    return handle;
}

void *GetProcAddress(void *module, const char *name)
{
    return module ? dlsym(module, name) : NULL;
}

int FreeLibrary(void *module)
{
    return module && dlclose(module) == 0;
}
