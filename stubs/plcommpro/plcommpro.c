/* Stand-in for the device vendor's native pull SDK plcommpro.dll (access panels over TCP 4370 or RS485),
   loaded by Mono as libplcommpro.so for the DllImport "plcommpro.dll" of 015_ACPService and 007_ACPCommands1.
   It talks to no panel: it is the panel too. Each panel is a folder $PLCOMMPRO_DIR/<ipaddress or COM port>
   (default /tmp/plcommpro), made on Connect unless it holds a file "offline" (then Connect fails):
     params.txt      Key=Value lines (Get/SetDeviceParam; unset items have defaults below)
     <table>.txt     one row a line, fields as the SDK's "Key=Value<TAB>Key=Value" text (Set/Get/DeleteDeviceData)
     rtlog.txt       real-time log lines, handed out and emptied by GetRTLog
     control.txt     one line per ControlDevice call: "op p1 p2 p3 options"
     files/<name>    SetDeviceFileData
   GetDeviceData answers a header line of the asked fields and then the rows' values in that order, comma
   separated, CR LF between lines. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <sys/stat.h>

typedef struct { char dir[512]; } panel;

static char *slurp(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *s; long n;
    if (!f) { s = malloc(1); *s = 0; return s; }
    fseek(f, 0, SEEK_END); n = ftell(f); fseek(f, 0, SEEK_SET);
    s = malloc(n + 1); n = (long)fread(s, 1, n, f); s[n] = 0; fclose(f);
    return s;
}

static void path_of(panel *p, const char *name, char *out)
{
    snprintf(out, 600, "%s/%s", p->dir, name);
}

static void table_path(panel *p, const char *table, char *out)
{
    char n[128]; int i;
    for (i = 0; table[i] && i < 100; i++) n[i] = (table[i] >= 'A' && table[i] <= 'Z') ? table[i] + 32 : table[i];
    n[i] = 0; strcat(n, ".txt");
    path_of(p, n, out);
}

/* Value of key in a row "K=V\tK=V"; returns length copied ("" when absent). */
static int field(const char *row, const char *key, char *out, int outsz)
{
    size_t kl = strlen(key);
    const char *s = row;
    *out = 0;
    while (*s) {
        const char *e = strpbrk(s, "\t\r\n"); size_t l = e ? (size_t)(e - s) : strlen(s);
        if (l > kl && s[kl] == '=' && strncasecmp(s, key, kl) == 0) {
            size_t vl = l - kl - 1; if ((int)vl >= outsz) vl = outsz - 1;
            memcpy(out, s + kl + 1, vl); out[vl] = 0; return (int)vl;
        }
        if (!e || *e != '\t') break;
        s = e + 1;
    }
    return 0;
}

/* A row matches a filter of "K=V" conditions (tab or comma separated); an empty filter matches all. */
static int matches(const char *row, const char *filter)
{
    char cond[256], v[256]; const char *s = filter;
    while (s && *s) {
        const char *e = strpbrk(s, "\t,"); size_t l = e ? (size_t)(e - s) : strlen(s);
        char *eq;
        if (l >= sizeof cond) l = sizeof cond - 1;
        memcpy(cond, s, l); cond[l] = 0;
        eq = strchr(cond, '=');
        if (eq) { *eq = 0; field(row, cond, v, sizeof v); if (strcmp(v, eq + 1) != 0) return 0; }
        s = e ? e + 1 : NULL;
    }
    return 1;
}

/* The key of a row: its first field, or first two for tables that hold several rows a pin. */
static void row_key(const char *table, const char *row, char *out)
{
    int n = (strcasecmp(table, "userauthorize") == 0 || strcasecmp(table, "templatev10") == 0) ? 2 : 1;
    const char *s = row; size_t l;
    while (n-- > 0 && s) { s = strchr(s, '\t'); if (s && n > 0) s++; }
    l = s ? (size_t)(s - row) : strcspn(row, "\r\n");
    if (l > 255) l = 255;
    memcpy(out, row, l); out[l] = 0;
}

/* Rewrites table, dropping rows for which drop(row) is true, then appending add (may be NULL). */
static int rewrite(panel *p, const char *table, const char *filter, const char *add)
{
    char path[600], tmp[610], k1[256], k2[256];
    char *old, *line, *save = NULL;
    FILE *f; int dropped = 0;
    table_path(p, table, path); snprintf(tmp, sizeof tmp, "%s.tmp", path);
    old = slurp(path);
    if (!(f = fopen(tmp, "wb"))) { free(old); return -1; }
    for (line = strtok_r(old, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save)) {
        int drop = 0;
        if (filter) drop = matches(line, filter);
        if (add) {
            char *a = strdup(add), *al, *s2 = NULL;
            row_key(table, line, k1);
            for (al = strtok_r(a, "\r\n", &s2); al && !drop; al = strtok_r(NULL, "\r\n", &s2)) {
                row_key(table, al, k2); if (strcmp(k1, k2) == 0) drop = 1;
            }
            free(a);
        }
        if (drop) dropped++; else fprintf(f, "%s\n", line);
    }
    if (add) {
        char *a = strdup(add), *al, *s2 = NULL;
        for (al = strtok_r(a, "\r\n", &s2); al; al = strtok_r(NULL, "\r\n", &s2)) if (*al) fprintf(f, "%s\n", al);
        free(a);
    }
    fclose(f); free(old);
    rename(tmp, path);
    return dropped;
}

void *Connect(const char *parameters)
{
    const char *base = getenv("PLCOMMPRO_DIR");
    char name[128] = "", probe[700], *e;
    const char *s = strstr(parameters ? parameters : "", "ipaddress=");
    panel *p;
    struct stat st;
    if (s) s += 10; else if ((s = strstr(parameters ? parameters : "", "port=COM"))) s += 5;
    if (!s) return NULL;
    strncpy(name, s, sizeof name - 1);
    if ((e = strchr(name, ','))) *e = 0;
    p = calloc(1, sizeof *p);
    snprintf(p->dir, sizeof p->dir, "%s/%s", base && *base ? base : "/tmp/plcommpro", name);
    mkdir(base && *base ? base : "/tmp/plcommpro", 0777); mkdir(p->dir, 0777);
    path_of(p, "offline", probe);
    if (stat(probe, &st) == 0) { free(p); return NULL; }
    return p;
}

void Disconnect(void *h) { free(h); }

int PullLastError(void) { return 0; }

static void param_value(panel *p, const char *key, char *out, int outsz)
{
    char path[600], *all, *line, *save = NULL;
    size_t kl = strlen(key);
    path_of(p, "params.txt", path); all = slurp(path);
    *out = 0;
    for (line = strtok_r(all, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save))
        if (strncasecmp(line, key, kl) == 0 && line[kl] == '=') { snprintf(out, outsz, "%s", line + kl + 1); free(all); return; }
    free(all);
    if (strcasecmp(key, "DateTime") == 0) {
        /* the panel's clock: seconds counted with 31-day months and 12-month years from 2000 */
        time_t t = time(NULL); struct tm tm; localtime_r(&t, &tm);
        snprintf(out, outsz, "%ld", ((((long)(tm.tm_year - 100) * 12 + tm.tm_mon) * 31 + tm.tm_mday - 1) * 24 + tm.tm_hour) * 3600L + tm.tm_min * 60 + tm.tm_sec);
    } else if (strcasecmp(key, "~SerialNumber") == 0) snprintf(out, outsz, "SN%s", strrchr(p->dir, '/') + 1);
    else if (strcasecmp(key, "FirmVer") == 0) snprintf(out, outsz, "AC Ver 1.0");
    else if (strcasecmp(key, "LockCount") == 0 || strcasecmp(key, "ReaderCount") == 0 || strcasecmp(key, "AuxInCount") == 0 || strcasecmp(key, "AuxOutCount") == 0) snprintf(out, outsz, "4");
    else snprintf(out, outsz, "0");
}

int GetDeviceParam(void *h, char *buffer, int size, const char *items)
{
    char *it = strdup(items ? items : ""), *k, *save = NULL, v[256];
    int used = 0;
    if (!h || size <= 0) { free(it); return -1; }
    buffer[0] = 0;
    for (k = strtok_r(it, ",", &save); k; k = strtok_r(NULL, ",", &save)) {
        param_value(h, k, v, sizeof v);
        used += snprintf(buffer + used, used < size ? size - used : 0, "%s%s=%s", used ? "," : "", k, v);
        if (used >= size) { free(it); return -2; }
    }
    free(it);
    return 0;
}

int SetDeviceParam(void *h, const char *itemsAndValues)
{
    char path[600], *all, *line, *save = NULL, *iv, *kv, *s2 = NULL;
    FILE *f;
    if (!h) return -1;
    path_of(h, "params.txt", path); all = slurp(path);
    iv = strdup(itemsAndValues ? itemsAndValues : "");
    if (!(f = fopen(path, "wb"))) { free(all); free(iv); return -1; }
    for (line = strtok_r(all, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save)) {
        char key[256]; size_t kl = strcspn(line, "="); int keep = 1;
        snprintf(key, sizeof key, "%.*s=", (int)kl, line);
        if (strstr(itemsAndValues, key) == itemsAndValues) keep = 0;
        { char k2[260]; snprintf(k2, sizeof k2, ",%s", key); if (strstr(itemsAndValues, k2)) keep = 0; }
        if (keep) fprintf(f, "%s\n", line);
    }
    for (kv = strtok_r(iv, ",", &s2); kv; kv = strtok_r(NULL, ",", &s2)) fprintf(f, "%s\n", kv);
    fclose(f); free(all); free(iv);
    return 0;
}

int SetDeviceData(void *h, const char *table, const char *data, const char *options)
{
    if (!h || !table || !*table) return -1;
    return rewrite(h, table, NULL, data ? data : "") < 0 ? -1 : 0;
}

int DeleteDeviceData(void *h, const char *table, const char *data, const char *options)
{
    if (!h || !table || !*table) return -1;
    return rewrite(h, table, data ? data : "", NULL) < 0 ? -1 : 0;
}

int GetDeviceDataCount(void *h, const char *table, const char *filter, const char *options)
{
    char path[600], *all, *line, *save = NULL; int n = 0;
    if (!h) return -1;
    table_path(h, table, path); all = slurp(path);
    for (line = strtok_r(all, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save)) if (matches(line, filter)) n++;
    free(all);
    return n;
}

int GetDeviceData(void *h, char *buffer, int size, const char *table, const char *fields, const char *filter, const char *options)
{
    char path[600], *all, *line, *save = NULL, v[4096];
    char *fl = strdup(fields ? fields : ""), *names[128]; int nf = 0, i, n = 0, used = 0;
    char *k, *s2 = NULL;
    if (!h || size <= 0) { free(fl); return -1; }
    for (k = strtok_r(fl, "\t", &s2); k && nf < 128; k = strtok_r(NULL, "\t", &s2)) names[nf++] = k;
    buffer[0] = 0;
    for (i = 0; i < nf; i++) used += snprintf(buffer + used, size - used, "%s%s", i ? "," : "", names[i]);
    table_path(h, table, path); all = slurp(path);
    for (line = strtok_r(all, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save)) {
        if (!matches(line, filter)) continue;
        if (used < size) used += snprintf(buffer + used, size - used, "\r\n");
        for (i = 0; i < nf && used < size; i++) {
            field(line, names[i], v, sizeof v);
            used += snprintf(buffer + used, size - used, "%s%s", i ? "," : "", v);
        }
        n++;
    }
    if (used < size) snprintf(buffer + used, size - used, "\r\n");
    free(all); free(fl);
    return used >= size ? -2 : n;
}

int GetRTLog(void *h, char *buffer, int size)
{
    char path[600], *all, *line, *save = NULL; int n = 0, used = 0; FILE *f;
    if (!h || size <= 0) return -1;
    path_of(h, "rtlog.txt", path); all = slurp(path);
    buffer[0] = 0;
    for (line = strtok_r(all, "\r\n", &save); line && used + (int)strlen(line) + 3 < size; line = strtok_r(NULL, "\r\n", &save)) {
        used += snprintf(buffer + used, size - used, "%s\r\n", line); n++;
    }
    if ((f = fopen(path, "wb"))) fclose(f);
    free(all);
    return n;
}

int ControlDevice(void *h, int operationId, int param1, int param2, long long param3, const char *options)
{
    char path[600]; FILE *f;
    if (!h) return -1;
    path_of(h, "control.txt", path);
    if (!(f = fopen(path, "ab"))) return -1;
    fprintf(f, "%d %d %d %lld %s\n", operationId, param1, param2, param3, options ? options : "");
    fclose(f);
    return 0;
}

int SetDeviceFileData(void *h, const char *filename, const char *buffer, int size, const char *options)
{
    char path[700]; FILE *f;
    if (!h) return -1;
    snprintf(path, sizeof path, "%s/files", ((panel *)h)->dir); mkdir(path, 0777);
    snprintf(path, sizeof path, "%s/files/%s", ((panel *)h)->dir, filename);
    if (!(f = fopen(path, "wb"))) return -1;
    fwrite(buffer, 1, size > 0 ? size : 0, f); fclose(f);
    return 0;
}

/* No network to search or panel to re-address: nothing answers. */
int SearchDevice(const char *commtype, const char *address, char *buffer) { if (buffer) buffer[0] = 0; return 0; }

int ModifyIPAddress(const char *commtype, const char *address, const char *buffer) { return 0; }
