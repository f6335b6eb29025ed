/*
 * STAND-IN for the Black Ice printer SDK and driver (BiAutoPrint32/64.dll, BlackIceDEVMODE.dll)
 * and for the Windows calls the samples make (kernel32 INI files, winspool DocumentPropertiesW).
 * It is not the vendor's code: it keeps each installed printer as an INI file in the folder named
 * by BLACKICE_PRINTERS and "prints" a document by writing the input's bytes to the output file
 * that the driver would produce. Built into one library; the DLL names are symlinks to it.
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <stdint.h>
#include <pthread.h>
#include <sys/stat.h>

#define API __attribute__((visibility("default")))
#define ALIAS(name, target) API __typeof__(target) name __attribute__((alias(#target)));
typedef uint16_t wch;
typedef int BOOL;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* ---------- strings ---------- */

static void to_utf8(const wch *w, char *out, size_t size)
{
    size_t n = 0;
    for (; w && *w && n + 4 < size; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c < 0x80) out[n++] = c;
        else if (c < 0x800) { out[n++] = 0xC0 | c >> 6; out[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[n++] = 0xE0 | c >> 12; out[n++] = 0x80 | (c >> 6 & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xF0 | c >> 18; out[n++] = 0x80 | (c >> 12 & 0x3F); out[n++] = 0x80 | (c >> 6 & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
}

static size_t to_wide(const char *s, wch *out, size_t size)
{
    const unsigned char *p = (const unsigned char *)s;
    size_t n = 0;
    while (*p && n + 2 < size) {
        uint32_t c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 0x3F);
        if (c >= 0x10000) { c -= 0x10000; out[n++] = 0xD800 + (c >> 10); out[n++] = 0xDC00 + (c & 0x3FF); }
        else out[n++] = c;
    }
    out[n] = 0;
    return n;
}

/* Windows paths: a backslash is a separator. */
static void unix_path(const char *in, char *out, size_t size)
{
    snprintf(out, size, "%s", in ? in : "");
    for (char *p = out; *p; p++) if (*p == '\\') *p = '/';
}

static char *trim(char *s)
{
    while (*s == ' ' || *s == '\t') s++;
    char *e = s + strlen(s);
    while (e > s && (e[-1] == ' ' || e[-1] == '\t' || e[-1] == '\r' || e[-1] == '\n')) *--e = 0;
    return s;
}

/* ---------- INI files, with the Windows rules ---------- */

static char *read_all(const char *path)
{
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *buf = malloc(n + 1);
    buf[fread(buf, 1, n, f)] = 0;
    fclose(f);
    return buf;
}

/* Calls fn for every section header (key NULL) and key, under the lock; fn returns nonzero to
 * stop, and so does the walk, with that value. */
static int ini_walk(const char *path, int (*fn)(void *, const char *sect, const char *key, const char *val), void *ctx)
{
    pthread_mutex_lock(&lock);
    char *buf = read_all(path), sect[512] = "", *save = NULL;
    int stop = 0;
    if (!buf) { pthread_mutex_unlock(&lock); return 0; }
    for (char *line = strtok_r(buf, "\n", &save); line && !stop; line = strtok_r(NULL, "\n", &save)) {
        char *t = trim(line), *eq;
        if (*t == '[') {
            char *e = strchr(t, ']');
            if (e) *e = 0;
            snprintf(sect, sizeof sect, "%s", trim(t + 1));
            stop = fn(ctx, sect, NULL, NULL);
        } else if (*t && *t != ';' && (eq = strchr(t, '='))) {
            *eq = 0;
            stop = fn(ctx, sect, trim(t), trim(eq + 1));
        }
    }
    free(buf);
    pthread_mutex_unlock(&lock);
    return stop;
}

struct lookup { const char *sect, *key; char *out; size_t size; int found; };

static int lookup_fn(void *c, const char *sect, const char *key, const char *val)
{
    struct lookup *l = c;
    if (key && !strcasecmp(sect, l->sect) && !strcasecmp(key, l->key)) {
        snprintf(l->out, l->size, "%s", val);
        l->found = 1;
        return 1;
    }
    return 0;
}

static int ini_get(const char *path, const char *sect, const char *key, const char *def, char *out, size_t size)
{
    struct lookup l = { sect, key, out, size, 0 };
    ini_walk(path, lookup_fn, &l);
    if (!l.found) snprintf(out, size, "%s", def ? def : "");
    return (int)strlen(out);
}

/* Sets key in sect; a NULL value deletes the key, a NULL key the whole section. */
static int ini_set(const char *path, const char *sect, const char *key, const char *val)
{
    pthread_mutex_lock(&lock);
    char *buf = read_all(path);
    size_t cap = (buf ? strlen(buf) : 0) + strlen(sect) + (key ? strlen(key) : 0) + (val ? strlen(val) : 0) + 16;
    char *out = calloc(cap, 1), *save = NULL, cur[512] = "";
    int in = 0, done = !key || !val ? 1 : 0, seen = 0;
    for (char *line = buf ? strtok_r(buf, "\n", &save) : NULL; line; line = strtok_r(NULL, "\n", &save)) {
        char copy[4096], *t, *eq;
        snprintf(copy, sizeof copy, "%s", line);
        t = trim(copy);
        if (*t == '[') {
            if (in && !done) { strcat(out, key); strcat(out, "="); strcat(out, val); strcat(out, "\n"); done = 1; }
            char *e = strchr(t, ']');
            if (e) *e = 0;
            snprintf(cur, sizeof cur, "%s", trim(t + 1));
            in = !strcasecmp(cur, sect);
            seen |= in;
            if (in && !key) continue;
        } else if (in && !key) {
            continue;
        } else if (in && (eq = strchr(t, '='))) {
            *eq = 0;
            if (!strcasecmp(trim(t), key)) {
                if (val && !done) { strcat(out, key); strcat(out, "="); strcat(out, val); strcat(out, "\n"); }
                done = 1;
                continue;
            }
        }
        strcat(out, line);
        strcat(out, "\n");
    }
    if (!done) {
        if (!seen) { strcat(out, "["); strcat(out, sect); strcat(out, "]\n"); }
        strcat(out, key); strcat(out, "="); strcat(out, val); strcat(out, "\n");
    }
    FILE *f = fopen(path, "wb");
    if (f) { fputs(out, f); fclose(f); }
    free(buf);
    free(out);
    pthread_mutex_unlock(&lock);
    return f != NULL;
}

/* ---------- kernel32 ---------- */

API int GetPrivateProfileStringA(const char *sect, const char *key, const char *def, char *out, int size, const char *file)
{
    char path[4096], *tmp;
    if (!out || size <= 0) return 0;
    unix_path(file, path, sizeof path);
    tmp = malloc(65536);
    ini_get(path, sect ? sect : "", key ? key : "", def, tmp, 65536);
    snprintf(out, size, "%s", tmp);
    free(tmp);
    return (int)strlen(out);
}

API int WritePrivateProfileStringA(const char *sect, const char *key, const char *val, const char *file)
{
    char path[4096];
    if (!sect) return 0;
    unix_path(file, path, sizeof path);
    return ini_set(path, sect, key, val);
}

API unsigned GetPrivateProfileIntA(const char *sect, const char *key, int def, const char *file)
{
    char buf[64];
    if (!GetPrivateProfileStringA(sect, key, "", buf, sizeof buf, file)) return (unsigned)def;
    return (unsigned)strtol(buf, NULL, 10);
}
ALIAS(GetPrivateProfileInt, GetPrivateProfileIntA)

/* ---------- printers and their DEVMODE ---------- */

enum { K_VERSION, K_OUTDIR, K_GENMETHOD, K_MULTIPAGE, K_KEEP, K_IMAGENAME, K_EXT, NKEYS };
static const char *KEYS[NKEYS] = { "DriverVersion", "OutputDirectory", "FileGenerationMethod",
    "MultipageImage", "KeepExistingFiles", "ImageFileName", "FileExtension" };

typedef struct devmode {
    char printer[512];
    char val[NKEYS][1024];
    wch ret[1024];              /* the last string handed out by a getter */
    struct devmode *next;
} devmode;

static devmode *handles;        /* every live handle: nothing else is ever dereferenced */

static void printer_file(const char *name, char *out, size_t size)
{
    const char *dir = getenv("BLACKICE_PRINTERS");
    snprintf(out, size, "%s/%s.ini", dir ? dir : ".", name);
}

static int is_printer(const char *name)
{
    char path[4096];
    struct stat st;
    if (!name || !*name || strchr(name, '/')) return 0;
    printer_file(name, path, sizeof path);
    return stat(path, &st) == 0;
}

static int is_supported(const char *name)
{
    char path[4096], ver[64];
    int major = 0, minor = 0;
    if (!is_printer(name)) return 0;
    printer_file(name, path, sizeof path);
    ini_get(path, "DEVMODE", "DriverVersion", "0", ver, sizeof ver);
    sscanf(ver, "%d.%d", &major, &minor);
    return major > 14 || (major == 14 && minor >= 16);
}

static devmode *find_handle(void *p)
{
    devmode *d;
    pthread_mutex_lock(&lock);
    for (d = handles; d && d != p; d = d->next) ;
    pthread_mutex_unlock(&lock);
    return d;
}

static void read_section(devmode *d, const char *path, const char *sect)
{
    for (int k = 0; k < NKEYS; k++) {
        char def[1024];
        snprintf(def, sizeof def, "%s", d->val[k]);
        ini_get(path, sect, KEYS[k], def, d->val[k], sizeof d->val[k]);
    }
}

static int write_section(const devmode *d, const char *printer, const char *sect)
{
    char path[4096];
    int ok = 1;
    printer_file(printer, path, sizeof path);
    for (int k = 0; k < NKEYS; k++) ok &= ini_set(path, sect, KEYS[k], d->val[k]);
    return ok;
}

static devmode *load(const char *name)
{
    char path[4096];
    if (!is_printer(name)) return NULL;
    devmode *d = calloc(1, sizeof *d);
    snprintf(d->printer, sizeof d->printer, "%s", name);
    printer_file(name, path, sizeof path);
    read_section(d, path, "DEVMODE");
    pthread_mutex_lock(&lock);
    d->next = handles;
    handles = d;
    pthread_mutex_unlock(&lock);
    return d;
}

API void *LoadBlackIceDEVMODE(const wch *printer)
{
    char name[512];
    to_utf8(printer, name, sizeof name);
    return load(name);
}

API BOOL ReleaseBlackIceDEVMODE(void *h)
{
    pthread_mutex_lock(&lock);
    for (devmode **p = &handles; *p; p = &(*p)->next)
        if (*p == h) { *p = (*p)->next; free(h); pthread_mutex_unlock(&lock); return 1; }
    pthread_mutex_unlock(&lock);
    return 0;
}

API BOOL SaveBlackIceDEVMODE(const wch *printer, void *h)
{
    char name[512];
    devmode *d = find_handle(h);
    to_utf8(printer, name, sizeof name);
    return d && is_printer(name) && write_section(d, name, "DEVMODE");
}

static const wch *ret_string(void *h, int key)
{
    devmode *d = find_handle(h);
    if (!d) return NULL;
    to_wide(d->val[key], d->ret, 1024);
    return d->ret;
}

API const wch *GetOutputDirectory(void *h) { return ret_string(h, K_OUTDIR); }
API const wch *GetImageFileName(void *h) { return ret_string(h, K_IMAGENAME); }
API const wch *GetFileExtension(void *h) { return ret_string(h, K_EXT); }

static int int_value(void *h, int key, int def)
{
    devmode *d = find_handle(h);
    return d ? atoi(d->val[key]) : def;
}

API int GetFileGenerationMethod(void *h) { return int_value(h, K_GENMETHOD, -1); }
API BOOL IsMultipageImageEnabled(void *h) { return int_value(h, K_MULTIPAGE, 0) != 0; }
API BOOL IsKeepExistingFilesEnabled(void *h) { return int_value(h, K_KEEP, 0) != 0; }

/* Profiles are the sections "[Profile <name>]" of the printer's file. */
struct profiles { int count, want; char name[512]; };

static int profile_fn(void *c, const char *sect, const char *key, const char *val)
{
    struct profiles *p = c;
    (void)val;
    if (key || strncasecmp(sect, "Profile ", 8)) return 0;
    if (p->count++ == p->want) { snprintf(p->name, sizeof p->name, "%s", sect + 8); return 1; }
    return 0;
}

static int list_profiles(const wch *printer, struct profiles *p)
{
    char name[512], path[4096];
    to_utf8(printer, name, sizeof name);
    if (!is_printer(name)) return 0;
    printer_file(name, path, sizeof path);
    ini_walk(path, profile_fn, p);
    return 1;
}

API int GetNumberOfProfiles(const wch *printer, int *count)
{
    struct profiles p = { 0, -1, "" };
    int ok = list_profiles(printer, &p);
    if (count) *count = p.count;
    return ok ? p.count : 0;
}

API BOOL GetProfileName(const wch *printer, unsigned index, wch *out, unsigned *size)
{
    struct profiles p = { 0, (int)index, "" };
    if (!list_profiles(printer, &p) || !*p.name || !out || !size) return 0;
    *size = (unsigned)to_wide(p.name, out, *size);
    return 1;
}

static void profile_section(const wch *profile, char *out, size_t size)
{
    char name[512];
    to_utf8(profile, name, sizeof name);
    snprintf(out, size, "Profile %s", name);
}

API BOOL CreateProfile(const wch *printer, const wch *profile, const wch *description, void *h)
{
    char name[512], sect[600];
    devmode *d = find_handle(h);
    (void)description;
    to_utf8(printer, name, sizeof name);
    profile_section(profile, sect, sizeof sect);
    return d && is_printer(name) && write_section(d, name, sect);
}

static int section_fn(void *c, const char *sect, const char *key, const char *val)
{
    (void)val;
    return !key && !strcasecmp(sect, c);
}

API BOOL ApplyProfile(const wch *printer, const wch *profile, void *h)
{
    char name[512], sect[600], path[4096];
    devmode *d = find_handle(h);
    to_utf8(printer, name, sizeof name);
    profile_section(profile, sect, sizeof sect);
    if (!d || !is_printer(name)) return 0;
    printer_file(name, path, sizeof path);
    if (!ini_walk(path, section_fn, sect)) return 0;
    read_section(d, path, sect);
    return 1;
}

API BOOL DeleteProfile(const wch *printer, const wch *profile)
{
    char name[512], sect[600], path[4096];
    to_utf8(printer, name, sizeof name);
    profile_section(profile, sect, sizeof sect);
    if (!is_printer(name)) return 0;
    printer_file(name, path, sizeof path);
    return ini_set(path, sect, NULL, NULL);
}

API BOOL ApplyProfileFile(const wch *printer, const wch *file, void *h)
{
    char name[512], raw[4096], path[4096];
    struct stat st;
    devmode *d = find_handle(h);
    to_utf8(printer, name, sizeof name);
    to_utf8(file, raw, sizeof raw);
    unix_path(raw, path, sizeof path);
    if (!d || !is_printer(name) || stat(path, &st)) return 0;
    read_section(d, path, "DEVMODE");
    return 1;
}

/* ---------- BiAutoPrint ---------- */

enum { E_OK, E_NOT_INITIALIZED, E_PRINTER, E_INPUT, E_OUTPUT, E_NO_DEFAULT };
static const char *ERRORS[] = {
    "The operation completed successfully.",
    "The Auto-print SDK is not initialized.",
    "The printer is not a supported Black Ice printer.",
    "The input file does not exist.",
    "The output file cannot be written.",
    "There is no default printer.",
};
static __thread int last_error;
static __thread wch error_text[256];
static int initialized;

API BOOL BIAPInitialize(void)
{
    pthread_mutex_lock(&lock);
    initialized++;
    pthread_mutex_unlock(&lock);
    return 1;
}

API BOOL BIAPUnInitialize(void)
{
    pthread_mutex_lock(&lock);
    if (initialized > 0) initialized--;
    pthread_mutex_unlock(&lock);
    return 1;
}

API short BIAPGetLastError(void) { return (short)last_error; }

API const wch *BIAPGetErrorString(int code)
{
    to_wide(code >= 0 && code <= E_NO_DEFAULT ? ERRORS[code] : "Unknown error.", error_text, 256);
    return error_text;
}
ALIAS(BIAPGetErrorStringW, BIAPGetErrorString)

API BOOL BIAPIsBlackIcePrinter(const wch *printer)
{
    char name[512];
    to_utf8(printer, name, sizeof name);
    return is_printer(name);
}
ALIAS(BIAPIsBlackIcePrinterW, BIAPIsBlackIcePrinter)

API BOOL BIAPIsSupportedPrinter(const wch *printer)
{
    char name[512];
    to_utf8(printer, name, sizeof name);
    return is_supported(name);
}
ALIAS(BIAPIsSupportedPrinterW, BIAPIsSupportedPrinter)

/* The folder names its default printer in a file called DEFAULT. */
API BOOL BIAPGetDefaultPrinter(wch *out, unsigned *size)
{
    char path[4096], name[512] = "";
    const char *dir = getenv("BLACKICE_PRINTERS");
    snprintf(path, sizeof path, "%s/DEFAULT", dir ? dir : ".");
    char *text = read_all(path);
    if (text) { snprintf(name, sizeof name, "%s", trim(text)); free(text); }
    if (!out || !size || !*size) return 0;
    *out = 0;
    if (!*name) { last_error = E_NO_DEFAULT; return 0; }
    *size = (unsigned)to_wide(name, out, *size);
    last_error = E_OK;
    return 1;
}
ALIAS(BIAPGetDefaultPrinterW, BIAPGetDefaultPrinter)

/* "<<VAR>>" in a driver path is the environment variable VAR. */
static void expand(const char *in, char *out, size_t size)
{
    size_t n = 0;
    while (*in && n + 1 < size) {
        const char *end;
        if (!strncmp(in, "<<", 2) && (end = strstr(in + 2, ">>"))) {
            char var[256];
            snprintf(var, sizeof var, "%.*s", (int)(end - in - 2), in + 2);
            const char *v = getenv(var);
            if (v) { n += snprintf(out + n, size - n, "%s", v); in = end + 2; if (n >= size) n = size - 1; continue; }
        }
        out[n++] = *in++;
    }
    out[n] = 0;
}

static BOOL fail(int code) { last_error = code; return 0; }

API BOOL BIAPStartPrintingEx(const wch *printer, const wch *file, int mode, const wch *output)
{
    char name[512], raw[4096], in[4096], target[4096], dir[4096], base[1024], ext[1024];
    to_utf8(printer, name, sizeof name);
    if (!initialized) return fail(E_NOT_INITIALIZED);
    if (!is_supported(name)) return fail(E_PRINTER);
    to_utf8(file, raw, sizeof raw);
    unix_path(raw, in, sizeof in);
    FILE *src = fopen(in, "rb");
    if (!src) return fail(E_INPUT);

    devmode *d = load(name);
    const char *slash = strrchr(in, '/');
    snprintf(base, sizeof base, "%s", slash ? slash + 1 : in);
    char *dot = strrchr(base, '.');
    if (dot && dot != base) *dot = 0;
    to_utf8(output, raw, sizeof raw);
    unix_path(raw, target, sizeof target);
    switch (mode & 7) {
    case 0:
        expand(d->val[K_OUTDIR], raw, sizeof raw);
        unix_path(raw, dir, sizeof dir);
        snprintf(target, sizeof target, "%s/%s", dir, base);
        break;
    case 1:
        snprintf(dir, sizeof dir, "%s", target);
        snprintf(target, sizeof target, "%s/%s", dir, d->val[K_IMAGENAME]);
        break;
    }
    if ((mode & 7) != 2 && d->val[K_EXT][0]) {
        snprintf(ext, sizeof ext, "%s%s", d->val[K_EXT][0] == '.' ? "" : ".", d->val[K_EXT]);
        strncat(target, ext, sizeof target - strlen(target) - 1);
    }
    int append = (mode & 8) || (atoi(d->val[K_MULTIPAGE]) && atoi(d->val[K_KEEP]));
    ReleaseBlackIceDEVMODE(d);

    FILE *dst = fopen(target, append ? "ab" : "wb");
    if (!dst) { fclose(src); return fail(E_OUTPUT); }
    char buf[65536];
    size_t n;
    int ok = 1;
    while ((n = fread(buf, 1, sizeof buf, src)) > 0) ok &= fwrite(buf, 1, n, dst) == n;
    fclose(src);
    ok &= fclose(dst) == 0;
    return ok ? (last_error = E_OK, 1) : fail(E_OUTPUT);
}
ALIAS(BIAPStartPrintingExW, BIAPStartPrintingEx)

API BOOL BIAPStartPrinting(const wch *printer, const wch *file)
{
    return BIAPStartPrintingEx(printer, file, 0, NULL);
}
ALIAS(BIAPStartPrintingW, BIAPStartPrinting)

API BOOL BIAPEndPrinting(void) { return 1; }

/* ---------- winspool ---------- */

#define DM_OUT_BUFFER 2
#define IDOK 1

/* Mode 0 gives the DEVMODE size; DM_OUT_BUFFER copies the given handle, else the printer's saved
 * settings; DM_IN_PROMPT shows no dialog and answers OK. */
API int DocumentPropertiesW(void *hwnd, void *hprinter, const wch *printer, void *out, void *in, int mode)
{
    (void)hwnd; (void)hprinter;
    if (mode == 0) return (int)sizeof(devmode);
    if (mode & DM_OUT_BUFFER) {
        devmode *d = find_handle(in), *own = NULL;
        if (!d) d = own = LoadBlackIceDEVMODE(printer);
        if (!d || !out) return -1;
        memcpy(out, d, sizeof *d);
        ((devmode *)out)->next = NULL;
        if (own) ReleaseBlackIceDEVMODE(own);
    }
    return IDOK;
}
