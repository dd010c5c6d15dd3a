/* Stands in for the INI-file functions of the Windows DLL kernel32 (GetPrivateProfileString,
 * WritePrivateProfileString, GetPrivateProfileInt; A = narrow strings, which Mono passes as UTF-8,
 * W = UTF-16), so that the project's unchanged Declare/DllImport lines work under Mono on Linux.
 * Sections and keys match without regard to case; backslashes in paths become slashes, a drive
 * letter is dropped, and path parts that differ only in case are found. Built by build.sh. */
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

typedef uint16_t wchar16;

/* Windows path to a Linux one: '\' -> '/', no "C:", each missing part matched without case (an exact name first). */
static void map_path(const char *in, char *out, size_t size)
{
    char tmp[4096];
    size_t n = 0;
    if (isalpha((unsigned char)in[0]) && in[1] == ':') in += 2;
    for (; *in && n < sizeof tmp - 1; in++) tmp[n++] = *in == '\\' ? '/' : *in;
    tmp[n] = 0;
    struct stat st;
    if (stat(tmp, &st) == 0 || size < 2) { snprintf(out, size, "%s", tmp); return; }
    out[0] = 0;
    char *p = tmp, *part;
    if (*p == '/') { strcpy(out, "/"); p++; }
    while ((part = strsep(&p, "/")) != NULL) {
        if (!*part) continue;
        size_t len = strlen(out);
        DIR *d = opendir(len ? out : ".");
        const char *name = part;
        struct dirent *e;
        char exact[4096];
        snprintf(exact, sizeof exact, "%s%s%s", out, (len && out[len - 1] != '/') ? "/" : "", part);
        while (d && stat(exact, &st) != 0 && (e = readdir(d)) != NULL)
            if (strcasecmp(e->d_name, part) == 0) { name = e->d_name; break; }
        snprintf(out + len, size - len, "%s%s", (len && out[len - 1] != '/') ? "/" : "", name);
        if (d) closedir(d);
    }
}

/* The file as lines without their line ends; returns the count, *buf holds the text. */
static int read_lines(const char *path, char **buf, char ***lines)
{
    FILE *f = fopen(path, "rb");
    long size = 0;
    if (f) { fseek(f, 0, SEEK_END); size = ftell(f); fseek(f, 0, SEEK_SET); }
    *buf = malloc(size + 1);
    if (f) { size = (long)fread(*buf, 1, size, f); fclose(f); }
    (*buf)[size] = 0;
    int count = 0;
    *lines = malloc(sizeof(char *) * (size + 2));
    char *p = *buf;
    if (size >= 3 && (unsigned char)p[0] == 0xEF && (unsigned char)p[1] == 0xBB && (unsigned char)p[2] == 0xBF) p += 3;
    while (*p) {
        (*lines)[count++] = p;
        char *nl = strchr(p, '\n');
        if (!nl) break;
        *nl = 0;
        if (nl > p && nl[-1] == '\r') nl[-1] = 0;
        p = nl + 1;
    }
    return count;
}

/* Copies s without its surrounding blanks into out (size bytes); returns out. */
static char *trim(const char *s, size_t n, char *out, size_t size)
{
    while (n && isspace((unsigned char)*s)) { s++; n--; }
    while (n && isspace((unsigned char)s[n - 1])) n--;
    if (n >= size) n = size - 1;
    memcpy(out, s, n);
    out[n] = 0;
    return out;
}

/* Section name of a "[name]" line, else NULL. */
static char *section_of(const char *line, char *out, size_t size)
{
    char t[1024];
    trim(line, strlen(line), t, sizeof t);
    char *end = strchr(t, ']');
    if (t[0] != '[' || !end) return NULL;
    return trim(t + 1, end - t - 1, out, size);
}

/* Key of a "key=value" line (value start in *value), else NULL. */
static char *key_of(const char *line, char *out, size_t size, const char **value)
{
    const char *eq = strchr(line, '=');
    if (!eq || line[strspn(line, " \t")] == ';') return NULL;
    *value = eq + 1;
    return trim(line, eq - line, out, size);
}

/* Appends a name to a double-NUL list; returns the new length or -1 when it no longer fits. */
static int list_add(char *ret, uint32_t size, uint32_t used, const char *name)
{
    size_t n = strlen(name);
    if (used + n + 2 > size) { if (used + 2 < size) memcpy(ret + used, name, size - used - 2); return -1; }
    memcpy(ret + used, name, n + 1);
    return (int)(used + n + 1);
}

static uint32_t get_string(const char *app, const char *key, const char *def, char *ret, uint32_t size, const char *file)
{
    char path[4096], name[1024], *buf, **lines;
    if (!ret || size == 0) return 0;
    map_path(file ? file : "", path, sizeof path);
    int count = read_lines(path, &buf, &lines), in_section = 0;
    int used = 0, full = 0;
    const char *value = NULL, *v;
    for (int i = 0; i < count && !full && !value; i++) {
        if (section_of(lines[i], name, sizeof name)) {
            in_section = app && strcasecmp(name, app) == 0;
            if (!app && (used = list_add(ret, size, used, name)) < 0) full = 1;
        } else if (in_section && key_of(lines[i], name, sizeof name, &v)) {
            if (!key) { if ((used = list_add(ret, size, used, name)) < 0) full = 1; }
            else if (strcasecmp(name, key) == 0) value = v;
        }
    }
    uint32_t n;
    if (!app || !key) {
        if (full) { /* truncated list: as Windows, size - 2 characters and two NULs */
            ret[size - 1] = 0;
            if (size > 1) ret[size - 2] = 0;
            n = size > 2 ? size - 2 : 0;
        } else { ret[used] = 0; n = used; }
    } else {
        char t[65536];
        trim(value ? value : (def ? def : ""), strlen(value ? value : (def ? def : "")), t, sizeof t);
        size_t len = strlen(t);
        if (value && len >= 2 && (t[0] == '"' || t[0] == '\'') && t[len - 1] == t[0]) { memmove(t, t + 1, len - 2); t[len -= 2] = 0; }
        if (len > size - 1) len = size - 1;
        memcpy(ret, t, len);
        ret[len] = 0;
        n = (uint32_t)len;
    }
    free(lines); free(buf);
    return n;
}

static int write_string(const char *app, const char *key, const char *val, const char *file)
{
    char path[4096], name[1024], *buf, **lines;
    const char *v;
    if (!app || !file) return 0;
    map_path(file, path, sizeof path);
    int count = read_lines(path, &buf, &lines);
    int start = -1, end = count, found = -1;   /* section header, line after its last entry, key line */
    for (int i = 0; i < count; i++) {
        if (section_of(lines[i], name, sizeof name)) {
            if (start >= 0) { break; }
            if (strcasecmp(name, app) == 0) { start = i; end = i + 1; }
        } else if (start >= 0) {
            if (lines[i][strspn(lines[i], " \t")]) end = i + 1;
            if (key && found < 0 && key_of(lines[i], name, sizeof name, &v) && strcasecmp(name, key) == 0) found = i;
        }
    }
    FILE *f = start < 0 && (!key || !val) ? NULL : fopen(path, "wb");   /* nothing to delete: no write */
    if (!f) { free(lines); free(buf); return start < 0 && (!key || !val); }
    for (int i = 0; i < count; i++) {
        if (start >= 0 && !key && i >= start && i < end) continue;     /* NULL key: drop the section */
        if (i == found) { if (val) fprintf(f, "%s=%s\r\n", key, val); continue; } /* NULL value: drop the key */
        if (start >= 0 && found < 0 && key && val && i == end) fprintf(f, "%s=%s\r\n", key, val);
        fprintf(f, "%s\r\n", lines[i]);
    }
    if (start >= 0 && found < 0 && key && val && end == count) fprintf(f, "%s=%s\r\n", key, val);
    if (start < 0 && key && val) fprintf(f, "[%s]\r\n%s=%s\r\n", app, key, val);
    fclose(f);
    free(lines); free(buf);
    return 1;
}

/* UTF-16 <-> UTF-8 for the W functions. */
static char *to_utf8(const wchar16 *s)
{
    if (!s) return NULL;
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *o = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = (char)c;
        else if (c < 0x800) { *o++ = (char)(0xC0 | c >> 6); *o++ = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { *o++ = (char)(0xE0 | c >> 12); *o++ = (char)(0x80 | (c >> 6 & 0x3F)); *o++ = (char)(0x80 | (c & 0x3F)); }
        else { *o++ = (char)(0xF0 | c >> 18); *o++ = (char)(0x80 | (c >> 12 & 0x3F)); *o++ = (char)(0x80 | (c >> 6 & 0x3F)); *o++ = (char)(0x80 | (c & 0x3F)); }
    }
    *o = 0;
    return out;
}

/* Decodes len bytes of UTF-8 (NULs kept) into at most size UTF-16 units; returns the units written. */
static uint32_t from_utf8(const char *s, uint32_t len, wchar16 *out, uint32_t size)
{
    uint32_t n = 0;
    for (uint32_t i = 0; i < len && n < size;) {
        unsigned char b = (unsigned char)s[i];
        uint32_t c, extra = b >= 0xF0 ? 3 : b >= 0xE0 ? 2 : b >= 0xC0 ? 1 : 0;
        c = extra ? b & (0x3F >> extra) : b;
        for (uint32_t k = 1; k <= extra && i + k < len; k++) c = c << 6 | (s[i + k] & 0x3F);
        i += extra + 1;
        if (c >= 0x10000) {
            if (n + 2 > size) break;
            out[n++] = (wchar16)(0xD800 + ((c - 0x10000) >> 10));
            out[n++] = (wchar16)(0xDC00 + ((c - 0x10000) & 0x3FF));
        } else out[n++] = (wchar16)c;
    }
    return n;
}

/* Mono passes a VB Declare's strings as UTF-8 even for "Declare Unicode" (VBByRefStr), and plain
 * strings as UTF-16 under CharSet.Unicode: the file name, never one character long, tells which. */
static int is_wide(const void *file)
{
    const unsigned char *b = file;
    return b && b[0] && !b[1];
}

static char *arg(const void *s, int wide)
{
    return !s ? NULL : wide ? to_utf8(s) : strdup(s);
}

/* UTF-16 units in n bytes of UTF-8: what the caller counts in the string it gets back. */
static uint32_t units(const char *s, uint32_t n)
{
    uint32_t u = 0;
    for (uint32_t i = 0; i < n; i++) {
        unsigned char b = (unsigned char)s[i];
        if ((b & 0xC0) != 0x80) u += b >= 0xF0 ? 2 : 1;
    }
    return u;
}

static uint32_t get_any(const void *app, const void *key, const void *def, void *ret, uint32_t size, const void *file)
{
    if (!ret || size == 0) return 0;
    int wide = is_wide(file);
    char *a = arg(app, wide), *k = arg(key, wide), *d = arg(def, wide), *f = arg(file, wide), *r = ret;
    uint32_t n, bytes = wide && a && k ? size * 3 + 2 : size;   /* names lists count as ASCII */
    if (wide) r = malloc(bytes);
    n = get_string(a, k, d, r, bytes, f);
    if (wide) {
        n = from_utf8(r, n, ret, size - 1);
        ((wchar16 *)ret)[n] = 0;
        if ((!a || !k) && n + 1 < size) ((wchar16 *)ret)[n + 1] = 0;
        free(r);
    } else n = units(r, n);
    free(a); free(k); free(d); free(f);
    return n;
}

static int64_t write_any(const void *app, const void *key, const void *val, const void *file)
{
    int wide = is_wide(file);
    char *a = arg(app, wide), *k = arg(key, wide), *v = arg(val, wide), *f = arg(file, wide);
    int64_t r = write_string(a, k, v, f);
    free(a); free(k); free(v); free(f);
    return r;
}

static uint32_t get_int(const void *app, const void *key, int32_t def, const void *file)
{
    int wide = is_wide(file);
    char *a = arg(app, wide), *k = arg(key, wide), *f = arg(file, wide), t[64];
    uint32_t r = get_string(a, k, "", t, sizeof t, f) ? (uint32_t)strtol(t, NULL, 10) : (uint32_t)def;
    free(a); free(k); free(f);
    return r;
}

/* The entry points as the project declares them (A, W, and the plain names of C# DllImports). The
 * write functions give a 64-bit result for callers that declare it as long. */
uint32_t GetPrivateProfileStringA(const char *a, const char *k, const char *d, char *r, uint32_t n, const char *f) { return get_any(a, k, d, r, n, f); }
uint32_t GetPrivateProfileStringW(const wchar16 *a, const wchar16 *k, const wchar16 *d, wchar16 *r, uint32_t n, const wchar16 *f) { return get_any(a, k, d, r, n, f); }
uint32_t GetPrivateProfileString(const void *a, const void *k, const void *d, void *r, uint32_t n, const void *f) { return get_any(a, k, d, r, n, f); }
int64_t WritePrivateProfileStringA(const char *a, const char *k, const char *v, const char *f) { return write_any(a, k, v, f); }
int64_t WritePrivateProfileStringW(const wchar16 *a, const wchar16 *k, const wchar16 *v, const wchar16 *f) { return write_any(a, k, v, f); }
int64_t WritePrivateProfileString(const void *a, const void *k, const void *v, const void *f) { return write_any(a, k, v, f); }
uint32_t GetPrivateProfileIntA(const char *a, const char *k, int32_t d, const char *f) { return get_int(a, k, d, f); }
uint32_t GetPrivateProfileIntW(const wchar16 *a, const wchar16 *k, int32_t d, const wchar16 *f) { return get_int(a, k, d, f); }

/* LoadLibrary/GetProcAddress/FreeLibrary for wrappers that probe a native DLL for an export:
 * "name.dll" is opened as libname.so on the library path; NULL when it isn't there. */
#include <dlfcn.h>
void *LoadLibrary(const char *name)
{
    char so[512];
    const char *dot = strrchr(name, '.');
    void *h = dlopen(name, RTLD_NOW);
    if (h) return h;
    snprintf(so, sizeof so, "lib%.*s.so", (int)(dot && !strcasecmp(dot, ".dll") ? dot - name : (long)strlen(name)), name);
    return dlopen(so, RTLD_NOW);
}
void *LoadLibraryA(const char *name) { return LoadLibrary(name); }
void *GetProcAddress(void *module, const char *name) { return module ? dlsym(module, name) : NULL; }
int FreeLibrary(void *module) { return module ? dlclose(module) == 0 : 0; }
