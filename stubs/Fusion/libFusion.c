/* Stand-in for Windows' Fusion.dll (the global assembly cache), built to bin/libFusion.so.
 * Exports CreateAssemblyCache; its object has IUnknown's three slots, then IAssemblyCache's
 * five methods in the order of src/GacUtil/IAssemblyCache.cs.
 * The cache is a folder: $GOING_GAC_DIR, by default $HOME/.going-gac. InstallAssembly copies
 * the manifest file to <cache>/<name>/<file>, where <name> is the file name without its
 * extension; UninstallAssembly removes <cache>/<name>. */
#include <dirent.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

typedef int32_t HRESULT;
typedef uint16_t WCHAR;
#define S_OK 0
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_POINTER ((HRESULT)0x80004003)
#define E_OUTOFMEMORY ((HRESULT)0x8007000E)
#define HRESULT_FROM_ERRNO(e) ((HRESULT)(0x80070000u | ((e) == ENOENT ? 2u : (e) == EACCES ? 5u : 31u)))
#define UNINSTALLED 1

typedef struct Cache { void **vtbl; int refs; } Cache;

static const unsigned char IID_IUnknown[16] = {0,0,0,0, 0,0, 0,0, 0xC0,0,0,0,0,0,0,0x46};
/* e707dcde-d1cd-11d2-bab9-00c04f8eceae */
static const unsigned char IID_IAssemblyCache[16] = {0xde,0xdc,0x07,0xe7, 0xcd,0xd1, 0xd2,0x11,
                                                     0xba,0xb9,0x00,0xc0,0x4f,0x8e,0xce,0xae};

static void to_utf8(const WCHAR *w, char *out, size_t size)
{
    size_t n = 0;
    for (; w && *w && n + 4 < size; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c <= 0xDBFF && w[1] >= 0xDC00 && w[1] <= 0xDFFF) {
            c = 0x10000 + ((c - 0xD800) << 10) + (w[1] - 0xDC00); w++;
        }
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = 0xC0 | (c >> 6); out[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[n++] = 0xE0 | (c >> 12); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xF0 | (c >> 18); out[n++] = 0x80 | ((c >> 12) & 0x3F); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
}

static void cache_dir(char *out, size_t size)
{
    const char *dir = getenv("GOING_GAC_DIR");
    if (dir && *dir) snprintf(out, size, "%s", dir);
    else snprintf(out, size, "%s/.going-gac", getenv("HOME") ? getenv("HOME") : ".");
}

static HRESULT QueryInterface(Cache *self, const unsigned char *iid, void **out)
{
    if (!out) return E_POINTER;
    if (memcmp(iid, IID_IUnknown, 16) && memcmp(iid, IID_IAssemblyCache, 16)) { *out = NULL; return E_NOINTERFACE; }
    self->refs++;
    *out = self;
    return S_OK;
}

static uint32_t AddRef(Cache *self) { return ++self->refs; }

static uint32_t Release(Cache *self)
{
    int refs = --self->refs;
    if (refs == 0) free(self);
    return refs;
}

static HRESULT remove_tree(const char *path)
{
    DIR *dir = opendir(path);
    struct dirent *entry;
    char child[4096];
    if (!dir) return HRESULT_FROM_ERRNO(errno);
    while ((entry = readdir(dir))) {
        if (!strcmp(entry->d_name, ".") || !strcmp(entry->d_name, "..")) continue;
        snprintf(child, sizeof child, "%s/%s", path, entry->d_name);
        unlink(child);
    }
    closedir(dir);
    return rmdir(path) ? HRESULT_FROM_ERRNO(errno) : S_OK;
}

static HRESULT UninstallAssembly(Cache *self, uint32_t flags, const WCHAR *name, void *reserved, uint32_t *disposition)
{
    char simple[1024], path[4096];
    HRESULT hr;
    to_utf8(name, simple, sizeof simple);
    cache_dir(path, sizeof path);
    strncat(path, "/", sizeof path - strlen(path) - 1);
    strncat(path, simple, sizeof path - strlen(path) - 1);
    hr = remove_tree(path);
    if (disposition && hr == S_OK) *disposition = UNINSTALLED;
    return hr;
}

static HRESULT QueryAssemblyInfo(Cache *self, uint32_t flags, const WCHAR *name, void *info) { return E_NOINTERFACE; }
static HRESULT CreateAssemblyCacheItem(Cache *self, uint32_t flags, void *reserved, void **item, const WCHAR *name) { return E_NOINTERFACE; }
static HRESULT CreateAssemblyScavenger(Cache *self, void **scavenger) { return E_NOINTERFACE; }

static HRESULT InstallAssembly(Cache *self, uint32_t flags, const WCHAR *manifest, void *reserved)
{
    char source[4096], target[4096], buffer[65536];
    const char *base;
    char *dot;
    FILE *in, *out;
    size_t n;
    to_utf8(manifest, source, sizeof source);
    base = strrchr(source, '/') ? strrchr(source, '/') + 1 : source;
    if (!(in = fopen(source, "rb"))) return HRESULT_FROM_ERRNO(errno);
    cache_dir(target, sizeof target);
    mkdir(target, 0755);
    n = strlen(target);
    snprintf(target + n, sizeof target - n, "/%s", base);
    if ((dot = strrchr(target + n, '.'))) *dot = 0;
    mkdir(target, 0755);
    n = strlen(target);
    snprintf(target + n, sizeof target - n, "/%s", base);
    if (!(out = fopen(target, "wb"))) { int e = errno; fclose(in); return HRESULT_FROM_ERRNO(e); }
    while ((n = fread(buffer, 1, sizeof buffer, in)) > 0) fwrite(buffer, 1, n, out);
    fclose(in);
    return fclose(out) ? HRESULT_FROM_ERRNO(errno) : S_OK;
}

static void *cache_vtbl[] = {
    (void *)QueryInterface, (void *)AddRef, (void *)Release,
    (void *)UninstallAssembly, (void *)QueryAssemblyInfo, (void *)CreateAssemblyCacheItem,
    (void *)CreateAssemblyScavenger, (void *)InstallAssembly,
};

HRESULT CreateAssemblyCache(void **cache, uint32_t reserved)
{
    Cache *self;
    if (!cache) return E_POINTER;
    if (!(self = calloc(1, sizeof *self))) return E_OUTOFMEMORY;
    self->vtbl = cache_vtbl;
    self->refs = 1;
    *cache = self;
    return S_OK;
}
