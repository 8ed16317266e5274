/*
 * Stand-in for kernel32.dll (Windows), built into bin/libkernel32.so, where Mono resolves
 * "kernel32" (Mono's own config sends "kernel32.dll" to its internal table, so an assembly that
 * imports "kernel32.dll" maps it here in its .dll.config). Only the functions that the parts call:
 *   GetPrivateProfileStringW, WritePrivateProfileStringW  (IQ_ProductUpdate's CWfxIni: Update.ini)
 *   CreateFileMappingA, OpenFileMappingA, MapViewOfFile, UnmapViewOfFile, CloseHandle,
 *   GetLastError                                          (IQ_ProductUpdate's CWfxMemMap: named shared memory)
 *   GetWindowsDirectoryA, GetSystemDirectoryA             (IQ_ProductUpdate's AppPath)
 *   GetCurrentThreadId                                    (GoingUIWrapper's Module1)
 *
 * Mono passes a VB Declare's ByVal String (VBByRefStr) as a UTF-8 char*, for Declare Unicode
 * too, and reads the caller's buffer back from those bytes; so every string here is UTF-8.
 * MONO_IOMAP does not reach native code, so the INI file's path is mapped here ('\' to '/').
 * Settings: GOING_WINDOWS_DIR (default $HOME/Windows) and GOING_SYSTEM_DIR (default the Windows
 * folder + /System32) name the folders; nothing is created.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <iconv.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <sys/syscall.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_ALREADY_EXISTS 183
#define ERROR_INVALID_ADDRESS 487
#define FILE_MAP_WRITE 2

static __thread int last_error;

int GetLastError(void) { return last_error; }

unsigned int GetCurrentThreadId(void) { return (unsigned int)syscall(SYS_gettid); }

/* ---- profile (INI) files ---- */

/* Converts n bytes with iconv into a new NUL-terminated buffer; *outlen gets its length. */
static char *convert(const char *to, const char *from, const char *in, size_t n, size_t *outlen)
{
    iconv_t cd = iconv_open(to, from);
    size_t cap = n * 2 + 4, left = cap;
    char *out = malloc(cap), *op = out, *ip = (char *)in;
    if (cd == (iconv_t)-1 || !out) { free(out); return NULL; }
    iconv(cd, &ip, &n, &op, &left);
    iconv_close(cd);
    *outlen = cap - left;
    memset(op, 0, left < 2 ? left : 2);
    return out;
}

/* Opens the file named with Windows separators ('\\' is taken as '/'). */
static FILE *open_ini(const char *path, const char *mode)
{
    char unix_path[4096];
    snprintf(unix_path, sizeof unix_path, "%s", path);
    for (char *p = unix_path; *p; p++)
        if (*p == '\\') *p = '/';
    return fopen(unix_path, mode);
}

/* Reads the whole file as UTF-8 text; *utf16 tells whether it started with a UTF-16LE BOM. */
static char *read_ini(const char *path, int *utf16)
{
    FILE *f = open_ini(path, "rb");
    char *raw, *text;
    long n;
    size_t len;
    *utf16 = 0;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    raw = malloc(n + 2);
    n = fread(raw, 1, n, f);
    fclose(f);
    raw[n] = raw[n + 1] = 0;
    if (n >= 2 && (unsigned char)raw[0] == 0xFF && (unsigned char)raw[1] == 0xFE) {
        *utf16 = 1;
        text = convert("UTF-8", "UTF-16LE", raw + 2, n - 2, &len);
        free(raw);
        return text;
    }
    return raw;
}

/* Writes UTF-8 text back, as UTF-16LE with its BOM when the file had one (as Windows does). */
static int write_ini(const char *path, const char *text, int utf16)
{
    FILE *f = open_ini(path, "wb");
    size_t len = strlen(text);
    int ok;
    if (!f) return 0;
    if (utf16) {
        char *wide = convert("UTF-16LE", "UTF-8", text, len, &len);
        ok = fwrite("\xFF\xFE", 1, 2, f) == 2 && fwrite(wide, 1, len, f) == len;
        free(wide);
    } else {
        ok = fwrite(text, 1, len, f) == len;
    }
    return fclose(f) == 0 && ok;
}

typedef struct { const char *s; int n; } span;

static span trim(const char *s, int n)
{
    while (n > 0 && (*s == ' ' || *s == '\t')) { s++; n--; }
    while (n > 0 && (s[n - 1] == ' ' || s[n - 1] == '\t' || s[n - 1] == '\r')) n--;
    return (span){ s, n };
}

static int same(span a, const char *b) { return (int)strlen(b) == a.n && strncasecmp(a.s, b, a.n) == 0; }

/* A line "[name]" gives its name; other lines give n = -1. */
static span section_of(span line)
{
    span t = trim(line.s, line.n);
    const char *end = t.n > 0 && t.s[0] == '[' ? memchr(t.s, ']', t.n) : NULL;
    return end ? trim(t.s + 1, end - t.s - 1) : (span){ NULL, -1 };
}

/* A line "key=value" gives its key; other lines give n = -1. */
static span key_of(span line)
{
    const char *eq = memchr(line.s, '=', line.n);
    return eq ? trim(line.s, eq - line.s) : (span){ NULL, -1 };
}

/* Splits text into lines (without their line ends); returns the count. */
static int split_lines(char *text, span **lines)
{
    int count = 0, cap = 16;
    char *p = text;
    *lines = malloc(cap * sizeof(span));
    while (*p) {
        char *nl = strchr(p, '\n');
        int n = nl ? nl - p : (int)strlen(p);
        if (count == cap) *lines = realloc(*lines, (cap *= 2) * sizeof(span));
        (*lines)[count++] = (span){ p, n > 0 && p[n - 1] == '\r' ? n - 1 : n };
        p += nl ? n + 1 : n;
    }
    return count;
}

/* Finds the value of key in section; returns 1 when found. */
static int find_value(char *text, const char *app, const char *key, span *value)
{
    span *lines;
    int count = split_lines(text, &lines), in_sec = 0, found = 0;
    for (int i = 0; i < count && !found; i++) {
        span sec = section_of(lines[i]), k;
        if (sec.n >= 0) { in_sec = same(sec, app); continue; }
        k = key_of(lines[i]);
        if (in_sec && k.n >= 0 && same(k, key)) {
            const char *eq = memchr(lines[i].s, '=', lines[i].n);
            *value = trim(eq + 1, lines[i].s + lines[i].n - eq - 1);
            /* Matching quotes around the value are dropped, as Windows does. */
            if (value->n >= 2 && (value->s[0] == '"' || value->s[0] == '\'') && value->s[value->n - 1] == value->s[0])
                *value = (span){ value->s + 1, value->n - 2 };
            found = 1;
        }
    }
    free(lines);
    return found;
}

/* Copies the value or the default into buf (nSize bytes with the terminator, cut at a character
 * boundary) and returns the bytes copied without the terminator. The section-list and key-list
 * forms (null section or key) are not used by the callers and copy the default. */
int GetPrivateProfileStringW(const char *app, const char *key, const char *def, char *buf, int nSize, const char *file)
{
    int utf16, n, found;
    char *text = file ? read_ini(file, &utf16) : NULL;
    span value = { def ? def : "", 0 };
    value.n = strlen(value.s);
    found = text && app && key && find_value(text, app, key, &value);
    if (!found) value = trim(value.s, value.n);
    if (nSize <= 0) { free(text); return 0; }
    n = value.n < nSize - 1 ? value.n : nSize - 1;
    while (n > 0 && n < value.n && ((unsigned char)value.s[n] & 0xC0) == 0x80) n--;
    memcpy(buf, value.s, n);
    buf[n] = 0;
    free(text);
    last_error = found ? 0 : ERROR_FILE_NOT_FOUND;
    return n;
}

/* Sets key=value in section (creating either), removes the key when value is null, or removes
 * the whole section when key is null. Returns nonzero on success. */
int WritePrivateProfileStringW(const char *app, const char *key, const char *value, const char *file)
{
    int utf16 = 0, count, sec_start = -1, sec_last = -1, sec_end = -1, key_line = -1, ok;
    char *text, *out, *p;
    span *lines;
    if (!app || !file) { last_error = ERROR_INVALID_PARAMETER; return 0; }
    text = read_ini(file, &utf16);
    if (!text) text = calloc(1, 1);
    count = split_lines(text, &lines);
    for (int i = 0, in_sec = 0; i < count; i++) {
        span sec = section_of(lines[i]), k;
        if (sec.n >= 0) {
            if (in_sec) sec_end = i;
            in_sec = sec_start < 0 && same(sec, app);
            if (in_sec) sec_start = sec_last = i;
            continue;
        }
        k = key_of(lines[i]);
        if (in_sec && trim(lines[i].s, lines[i].n).n > 0) sec_last = i;
        if (in_sec && key && key_line < 0 && k.n >= 0 && same(k, key)) key_line = i;
    }
    if (sec_start >= 0 && sec_end < 0) sec_end = count;
    out = malloc(strlen(text) + count + strlen(app) + (key ? strlen(key) : 0) + (value ? strlen(value) : 0) + 16);
    p = out;
    for (int i = 0; i < count; i++) {
        if (!key && i >= sec_start && i < sec_end) continue;
        if (i == key_line && !value) continue;
        if (i == key_line) p += sprintf(p, "%s=%s\r\n", key, value);
        else p += sprintf(p, "%.*s\r\n", lines[i].n, lines[i].s);
        if (i == sec_last && key_line < 0 && key && value) p += sprintf(p, "%s=%s\r\n", key, value);
    }
    if (sec_start < 0 && key && value) sprintf(p, "[%s]\r\n%s=%s\r\n", app, key, value);
    ok = write_ini(file, out, utf16);
    last_error = ok ? 0 : ERROR_FILE_NOT_FOUND;
    free(lines);
    free(text);
    free(out);
    return ok;
}

/* ---- named shared memory ----
 * A mapping handle is the descriptor of the POSIX shared memory object "/NAME". Each handle holds
 * a shared flock, so a name lives while any process holds a handle to it, as on Windows: an
 * object that nobody holds any more (its last holder ended) counts as gone and is removed. */

/* Takes the handle's hold on an opened object; returns 0 (and removes it) when it was left over. */
static int hold(int fd, const char *shm_name)
{
    if (flock(fd, LOCK_EX | LOCK_NB) == 0) {
        shm_unlink(shm_name);
        close(fd);
        return 0;
    }
    flock(fd, LOCK_SH);
    return 1;
}

static void shm_name_of(char *out, const char *name) { snprintf(out, 256, "/%s", name); }

int CreateFileMappingA(int hFile, const void *attributes, int flProtect, int sizeHigh, int sizeLow, const char *name)
{
    char shm_name[256];
    off_t size = ((off_t)(unsigned int)sizeHigh << 32) | (unsigned int)sizeLow;
    /* Only the paging-file form (INVALID_HANDLE_VALUE) with a name is used by the callers. The
     * attributes (a SECURITY_ATTRIBUTES*, NULL for the defaults) are not kept here. */
    if (hFile != -1 || !name || size == 0) { last_error = ERROR_INVALID_PARAMETER; return 0; }
    shm_name_of(shm_name, name);
    for (;;) {
        int fd = shm_open(shm_name, O_RDWR | O_CREAT | O_EXCL, 0600);
        if (fd >= 0) {
            flock(fd, LOCK_SH);
            if (ftruncate(fd, size) != 0) { shm_unlink(shm_name); close(fd); last_error = ERROR_INVALID_PARAMETER; return 0; }
            last_error = 0;
            return fd;
        }
        if (errno != EEXIST) { last_error = ERROR_INVALID_PARAMETER; return 0; }
        fd = shm_open(shm_name, O_RDWR, 0600);
        if (fd < 0 && errno != ENOENT) { last_error = ERROR_INVALID_PARAMETER; return 0; }
        if (fd >= 0 && hold(fd, shm_name)) {
            last_error = ERROR_ALREADY_EXISTS;
            return fd;
        }
    }
}

int OpenFileMappingA(int dwDesiredAccess, int bInheritHandle, const char *name)
{
    char shm_name[256];
    int fd;
    if (!name) { last_error = ERROR_INVALID_PARAMETER; return 0; }
    shm_name_of(shm_name, name);
    fd = shm_open(shm_name, O_RDWR, 0600);
    if (fd < 0 || !hold(fd, shm_name)) { last_error = ERROR_FILE_NOT_FOUND; return 0; }
    last_error = 0;
    return fd;
}

int CloseHandle(int hObject)
{
    if (close(hObject) != 0) { last_error = ERROR_INVALID_HANDLE; return 0; }
    return 1;
}

/* The views mapped here, so that UnmapViewOfFile knows their lengths. */
static struct view { void *addr; size_t len; } views[64];
static pthread_mutex_t views_lock = PTHREAD_MUTEX_INITIALIZER;

/* Maps the view below 2 GiB, since the callers take its address as a 32-bit Integer. */
static void *map_low(size_t len, int prot, int fd, off_t offset)
{
#ifdef MAP_32BIT
    void *addr = mmap(NULL, len, prot, MAP_SHARED | MAP_32BIT, fd, offset);
    return addr == MAP_FAILED ? NULL : addr;
#else
    size_t step = (len + 0xFFFF) & ~(size_t)0xFFFF;
    for (uintptr_t at = 0x10000000; at + len <= 0x80000000u; at += step) {
        void *addr = mmap((void *)at, len, prot, MAP_SHARED | MAP_FIXED_NOREPLACE, fd, offset);
        if (addr == (void *)at) return addr;
        if (addr != MAP_FAILED) munmap(addr, len);
    }
    return NULL;
#endif
}

int MapViewOfFile(int hFileMappingObject, int dwDesiredAccess, int offsetHigh, int offsetLow, int bytesToMap)
{
    struct stat st;
    off_t offset = ((off_t)(unsigned int)offsetHigh << 32) | (unsigned int)offsetLow;
    size_t len;
    void *addr;
    int slot;
    if (fstat(hFileMappingObject, &st) != 0) { last_error = ERROR_INVALID_HANDLE; return 0; }
    /* A size of 0 maps from the offset to the end of the object. */
    len = bytesToMap ? (size_t)(unsigned int)bytesToMap : (size_t)(st.st_size - offset);
    pthread_mutex_lock(&views_lock);
    for (slot = 0; slot < 64 && views[slot].addr; slot++) {}
    addr = slot < 64 ? map_low(len, (dwDesiredAccess & FILE_MAP_WRITE) ? PROT_READ | PROT_WRITE : PROT_READ, hFileMappingObject, offset) : NULL;
    if (addr) views[slot] = (struct view){ addr, len };
    pthread_mutex_unlock(&views_lock);
    last_error = addr ? 0 : ERROR_INVALID_PARAMETER;
    return (int)(intptr_t)addr;
}

/* lpBaseAddress is the view's address, as MapViewOfFile returned it. */
int UnmapViewOfFile(const void *lpBaseAddress)
{
    void *addr = (void *)lpBaseAddress;
    int done = 0;
    pthread_mutex_lock(&views_lock);
    for (int i = 0; i < 64 && !done; i++)
        if (addr && views[i].addr == addr) {
            munmap(addr, views[i].len);
            views[i].addr = NULL;
            done = 1;
        }
    pthread_mutex_unlock(&views_lock);
    last_error = done ? 0 : ERROR_INVALID_ADDRESS;
    return done;
}

/* ---- Windows folders ---- */

static int windows_dir(char *out, size_t size)
{
    const char *dir = getenv("GOING_WINDOWS_DIR"), *home = getenv("HOME");
    return dir ? snprintf(out, size, "%s", dir) : snprintf(out, size, "%s/Windows", home ? home : "");
}

/* Copies the folder when it fits and returns its length; otherwise returns the size needed. */
static int copy_dir(const char *dir, char *lpBuffer, int nSize)
{
    int len = strlen(dir);
    if (len >= nSize) return len + 1;
    memcpy(lpBuffer, dir, len + 1);
    return len;
}

int GetWindowsDirectoryA(char *lpBuffer, int nSize)
{
    char dir[4096];
    windows_dir(dir, sizeof dir);
    return copy_dir(dir, lpBuffer, nSize);
}

int GetSystemDirectoryA(char *lpBuffer, int nSize)
{
    char dir[4096];
    const char *sys = getenv("GOING_SYSTEM_DIR");
    if (sys) snprintf(dir, sizeof dir, "%s", sys);
    else {
        windows_dir(dir, sizeof dir - 10);
        strcat(dir, "/System32");
    }
    return copy_dir(dir, lpBuffer, nSize);
}
