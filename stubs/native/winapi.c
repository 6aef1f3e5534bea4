/*
 * Stand-in for the Windows DLL functions PLCAP calls (kernel32, winmm, sensapi), so the program's
 * P/Invokes work under Mono on Linux. Built as libplcapwin.so; PLCAP.exe.config maps the DLL names
 * to it with <dllmap>.
 *
 * Strings: the INI functions are declared CharSet.Unicode, so Mono passes UTF-16 (2-byte) strings.
 * Mono passes a ByVal String as a pointer to the managed characters, so the returned text is
 * written straight into the caller's String buffer, as on Windows.
 *
 * INI paths: backslashes become '/', as Mono with MONO_IOMAP=all maps FileStream paths, so
 * "c:\KinTai\config.ini" is the file "c:/KinTai/config.ini" under the working folder (a folder named
 * "c:"). No case folding (Mono 6.8 does none either).
 *
 * INI files are handled as bytes (lines not touched keep their bytes); names are compared as
 * UTF-8, ASCII letters case-insensitively. Values are decoded as UTF-8, or as GB18030 when not
 * valid UTF-8 (files written by Chinese Windows). A file with a UTF-16LE BOM is read and written
 * back as UTF-16LE. New lines are written in UTF-8 with the file's line ending (CRLF for new files).
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <iconv.h>
#include <pthread.h>

#define EXPORT __attribute__((visibility("default")))

typedef uint16_t wchar16;

static pthread_mutex_t ini_lock = PTHREAD_MUTEX_INITIALIZER;

/* ---------- UTF-16 <-> UTF-8 ---------- */

static size_t w16len(const wchar16 *s) { size_t n = 0; while (s[n]) n++; return n; }

/* UTF-16 (NUL-terminated) to a malloc'ed UTF-8 string. */
static char *w16_to_utf8(const wchar16 *s)
{
    size_t n = w16len(s), o = 0;
    char *out = malloc(n * 3 + 1);
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000) {
            c = 0x10000 + ((c - 0xD800) << 10) + (s[i + 1] - 0xDC00);
            i++;
        }
        if (c < 0x80) out[o++] = (char)c;
        else if (c < 0x800) { out[o++] = 0xC0 | (c >> 6); out[o++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[o++] = 0xE0 | (c >> 12); out[o++] = 0x80 | ((c >> 6) & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
        else { out[o++] = 0xF0 | (c >> 18); out[o++] = 0x80 | ((c >> 12) & 0x3F); out[o++] = 0x80 | ((c >> 6) & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
    }
    out[o] = 0;
    return out;
}

/* UTF-8 bytes to UTF-16 in out (room for n units each). Returns units written, or -1 if invalid. */
static long utf8_to_w16(const unsigned char *s, size_t len, wchar16 *out)
{
    size_t i = 0; long o = 0;
    while (i < len) {
        uint32_t c = s[i]; int extra;
        if (c < 0x80) extra = 0;
        else if ((c & 0xE0) == 0xC0) { c &= 0x1F; extra = 1; }
        else if ((c & 0xF0) == 0xE0) { c &= 0x0F; extra = 2; }
        else if ((c & 0xF8) == 0xF0) { c &= 0x07; extra = 3; }
        else return -1;
        if (extra && i + extra >= len) return -1;
        for (int k = 1; k <= extra; k++) {
            if ((s[i + k] & 0xC0) != 0x80) return -1;
            c = (c << 6) | (s[i + k] & 0x3F);
        }
        i += extra + 1;
        if (c >= 0x10000) { c -= 0x10000; out[o++] = 0xD800 + (c >> 10); out[o++] = 0xDC00 + (c & 0x3FF); }
        else out[o++] = (wchar16)c;
    }
    return o;
}

/* Value bytes to UTF-16: UTF-8, else GB18030, else one U+FFFD per byte. out has room for len units. */
static long bytes_to_w16(const char *s, size_t len, wchar16 *out)
{
    long n = utf8_to_w16((const unsigned char *)s, len, out);
    if (n >= 0) return n;
    iconv_t cd = iconv_open("UTF-16LE", "GB18030");
    if (cd != (iconv_t)-1) {
        char *in = (char *)s, *op = (char *)out;
        size_t inl = len, outl = len * 2;
        size_t r = iconv(cd, &in, &inl, &op, &outl);
        iconv_close(cd);
        if (r != (size_t)-1 && inl == 0) return (long)((op - (char *)out) / 2);
    }
    for (size_t i = 0; i < len; i++) out[i] = 0xFFFD;
    return (long)len;
}

/* ---------- file access ---------- */

/* Windows path to the file Mono (MONO_IOMAP=all) opens: '\' -> '/'. */
static char *map_path(const wchar16 *wpath)
{
    char *p = w16_to_utf8(wpath);
    for (char *q = p; *q; q++) if (*q == '\\') *q = '/';
    return p;
}

typedef struct { char *data; size_t len; int utf16; } inifile;

/* Reads the whole file (UTF-16LE BOM files converted to UTF-8). Returns 0 if it cannot be read. */
static int load_file(const char *path, inifile *f)
{
    f->data = NULL; f->len = 0; f->utf16 = 0;
    FILE *fp = fopen(path, "rb");
    if (!fp) return 0;
    size_t cap = 4096, len = 0, r;
    char *buf = malloc(cap);
    while ((r = fread(buf + len, 1, cap - len, fp)) > 0) {
        len += r;
        if (len == cap) buf = realloc(buf, cap *= 2);
    }
    fclose(fp);
    if (len >= 2 && (unsigned char)buf[0] == 0xFF && (unsigned char)buf[1] == 0xFE) {
        size_t units = (len - 2) / 2;
        wchar16 *w = malloc((units + 1) * sizeof(wchar16));
        memcpy(w, buf + 2, units * 2);
        w[units] = 0;
        free(buf);
        buf = w16_to_utf8(w);
        free(w);
        len = strlen(buf);
        f->utf16 = 1;
    } else if (len >= 3 && memcmp(buf, "\xEF\xBB\xBF", 3) == 0) {
        memmove(buf, buf + 3, len - 3);   /* the BOM is written back on save */
        len -= 3;
        f->utf16 = 2;
    }
    f->data = buf; f->len = len;
    return 1;
}

/* Writes the file through a temporary file and rename. Returns 1 on success. */
static int save_file(const char *path, const inifile *f)
{
    size_t pl = strlen(path);
    char *tmp = malloc(pl + 8);
    memcpy(tmp, path, pl); memcpy(tmp + pl, ".tmp~", 6);
    FILE *fp = fopen(tmp, "wb");
    if (!fp) { free(tmp); return 0; }
    int ok = 1;
    if (f->utf16 == 1) {
        size_t cap = f->len + 1;
        wchar16 *w = malloc(cap * sizeof(wchar16));
        long n = utf8_to_w16((const unsigned char *)f->data, f->len, w);
        if (n < 0) n = bytes_to_w16(f->data, f->len, w);
        ok = fwrite("\xFF\xFE", 1, 2, fp) == 2 && fwrite(w, 2, (size_t)n, fp) == (size_t)n;
        free(w);
    } else {
        if (f->utf16 == 2) ok = fwrite("\xEF\xBB\xBF", 1, 3, fp) == 3;
        ok = ok && fwrite(f->data, 1, f->len, fp) == f->len;
    }
    ok = (fclose(fp) == 0) && ok;
    if (ok) ok = rename(tmp, path) == 0;
    if (!ok) remove(tmp);
    free(tmp);
    return ok;
}

/* ---------- INI parsing ---------- */

typedef struct { size_t start, end, next; } span;   /* line [start,end) without EOL; next line */

static int next_line(const inifile *f, size_t pos, span *ln)
{
    if (pos >= f->len) return 0;
    size_t e = pos;
    while (e < f->len && f->data[e] != '\n') e++;
    ln->start = pos;
    ln->next = e < f->len ? e + 1 : e;
    if (e > pos && f->data[e - 1] == '\r') e--;
    ln->end = e;
    return 1;
}

static int is_blank(char c) { return c == ' ' || c == '\t'; }

static void trim(const char *d, size_t *s, size_t *e)
{
    while (*s < *e && is_blank(d[*s])) (*s)++;
    while (*e > *s && is_blank(d[*e - 1])) (*e)--;
}

static int name_eq(const char *a, size_t alen, const char *b)
{
    size_t bl = strlen(b);
    if (alen != bl) return 0;
    for (size_t i = 0; i < alen; i++) {
        unsigned char x = a[i], y = b[i];
        if (x >= 'A' && x <= 'Z') x += 32;
        if (y >= 'A' && y <= 'Z') y += 32;
        if (x != y) return 0;
    }
    return 1;
}

/* Is the line a section header? Sets the trimmed name range. */
static int section_name(const inifile *f, const span *ln, size_t *ns, size_t *ne)
{
    size_t s = ln->start, e = ln->end;
    trim(f->data, &s, &e);
    if (s >= e || f->data[s] != '[') return 0;
    size_t c = s + 1;
    while (c < e && f->data[c] != ']') c++;
    *ns = s + 1; *ne = c;
    trim(f->data, ns, ne);
    return 1;
}

/* Key line? Sets key and value ranges (trimmed). Comment lines (';') are not keys. */
static int key_value(const inifile *f, const span *ln, size_t *ks, size_t *ke, size_t *vs, size_t *ve)
{
    size_t s = ln->start, e = ln->end;
    trim(f->data, &s, &e);
    if (s >= e || f->data[s] == ';') return 0;
    size_t eq = s;
    while (eq < e && f->data[eq] != '=') eq++;
    *ks = s; *ke = eq; trim(f->data, ks, ke);
    if (eq < e) { *vs = eq + 1; *ve = e; trim(f->data, vs, ve); }
    else { *vs = *ve = e; }
    return 1;
}

/* Finds section sec: *body = first line after the header, *send = start of the next section (or
 * file end), *hdr = header line start, *last = end of the last non-blank line of the section. */
static int find_section(const inifile *f, const char *sec, size_t *hdr, size_t *body, size_t *send, size_t *last)
{
    span ln; size_t pos = 0, ns, ne; int found = 0;
    while (next_line(f, pos, &ln)) {
        if (section_name(f, &ln, &ns, &ne)) {
            if (found) { *send = ln.start; return 1; }
            if (name_eq(f->data + ns, ne - ns, sec)) {
                found = 1; *hdr = ln.start; *body = ln.next; *last = ln.next;
            }
        } else if (found) {
            size_t s = ln.start, e = ln.end;
            trim(f->data, &s, &e);
            if (s < e) *last = ln.next;
        }
        pos = ln.next;
    }
    if (found) *send = f->len;
    return found;
}

/* Copies src (n units) to a caller buffer of size units, NUL-terminated, cut at size-1. Lists
 * (sections/keys) keep a double NUL at the end. Returns the units copied (Windows' count). */
static int copy_out(wchar16 *buf, int size, const wchar16 *src, long n, int list)
{
    if (!buf || size <= 0) return 0;
    if (!list) {
        if (n > size - 1) n = size - 1;
        memcpy(buf, src, (size_t)n * 2);
        buf[n] = 0;
        return (int)n;
    }
    if (size < 2) { buf[0] = 0; return 0; }
    if (n > size - 2) {   /* cut: Windows returns size-2 */
        memcpy(buf, src, (size_t)(size - 2) * 2);
        buf[size - 2] = 0; buf[size - 1] = 0;
        return size - 2;
    }
    memcpy(buf, src, (size_t)n * 2);
    buf[n] = 0;
    if (n == 0) buf[1] = 0;
    return (int)n;
}

/* Appends name (bytes) plus a NUL to a growing UTF-16 list. */
static void list_add(wchar16 **lst, long *n, long *cap, const char *s, size_t len)
{
    if (*n + (long)len + 2 > *cap) { *cap = (*n + (long)len + 2) * 2; *lst = realloc(*lst, (size_t)*cap * 2); }
    *n += bytes_to_w16(s, len, *lst + *n);
    (*lst)[(*n)++] = 0;
}

/* DWORD GetPrivateProfileStringW(LPCWSTR app, LPCWSTR key, LPCWSTR def, LPWSTR buf, DWORD size,
 * LPCWSTR file). app NULL: section names; key NULL: key names of app (both NUL-separated).
 * Missing key or file: def (trailing blanks removed). Quotes around a value are removed. */
EXPORT uint32_t GetPrivateProfileStringW(const wchar16 *app, const wchar16 *key, const wchar16 *def,
                                         wchar16 *buf, uint32_t size, const wchar16 *file)
{
    int isize = size > 0x7FFFFFFF ? 0x7FFFFFFF : (int)size;
    if (!buf || isize == 0) return 0;
    if (!file) { buf[0] = 0; return 0; }
    pthread_mutex_lock(&ini_lock);
    char *path = map_path(file);
    inifile f;
    int have = load_file(path, &f);
    free(path);
    int result = -1;
    if (have && (!app || !key)) {
        wchar16 *lst = NULL; long n = 0, cap = 0;
        span ln; size_t pos = 0, ns, ne, ks, ke, vs, ve; int in = 0;
        char *sec = app ? w16_to_utf8(app) : NULL;
        while (next_line(&f, pos, &ln)) {
            if (section_name(&f, &ln, &ns, &ne)) {
                if (!app) list_add(&lst, &n, &cap, f.data + ns, ne - ns);
                else in = name_eq(f.data + ns, ne - ns, sec);
            } else if (app && in && key_value(&f, &ln, &ks, &ke, &vs, &ve)) {
                list_add(&lst, &n, &cap, f.data + ks, ke - ks);
            }
            pos = ln.next;
        }
        /* n counts the NUL after every name; Windows' count excludes only the final list NUL. */
        result = copy_out(buf, isize, lst, n, 1);
        free(lst); free(sec);
    } else if (have) {
        char *sec = w16_to_utf8(app), *k = w16_to_utf8(key);
        size_t hdr, body, send, last;
        if (find_section(&f, sec, &hdr, &body, &send, &last)) {
            span ln; size_t pos = body, ks, ke, vs, ve;
            while (pos < send && next_line(&f, pos, &ln)) {
                if (key_value(&f, &ln, &ks, &ke, &vs, &ve) && name_eq(f.data + ks, ke - ks, k)) {
                    if (ve - vs >= 2 && (f.data[vs] == '"' || f.data[vs] == '\'') && f.data[ve - 1] == f.data[vs]) { vs++; ve--; }
                    wchar16 *w = malloc((ve - vs + 1) * sizeof(wchar16));
                    long n = bytes_to_w16(f.data + vs, ve - vs, w);
                    result = copy_out(buf, isize, w, n, 0);
                    free(w);
                    break;
                }
                pos = ln.next;
            }
        }
        free(sec); free(k);
    }
    if (!app || !key) {
        if (result < 0) result = copy_out(buf, isize, NULL, 0, 1);
    } else if (result < 0) {
        size_t n = def ? w16len(def) : 0;
        while (n > 0 && (def[n - 1] == ' ' || def[n - 1] == '\t')) n--;
        result = copy_out(buf, isize, def, (long)n, 0);
    }
    free(f.data);
    pthread_mutex_unlock(&ini_lock);
    return (uint32_t)result;
}

/* Replaces bytes [s,e) of f with ins (inslen bytes). */
static void splice(inifile *f, size_t s, size_t e, const char *ins, size_t inslen)
{
    size_t nl = f->len - (e - s) + inslen;
    char *d = malloc(nl + 1);
    memcpy(d, f->data, s);
    memcpy(d + s, ins, inslen);
    memcpy(d + s + inslen, f->data + e, f->len - e);
    free(f->data);
    f->data = d; f->len = nl;
}

/* BOOL WritePrivateProfileStringW(LPCWSTR app, LPCWSTR key, LPCWSTR str, LPCWSTR file).
 * str NULL deletes the key, key NULL deletes the section. File and section are created on write
 * (the folder must exist). Returns nonzero on success. */
EXPORT int32_t WritePrivateProfileStringW(const wchar16 *app, const wchar16 *key, const wchar16 *str,
                                          const wchar16 *file)
{
    if (!app && !key && !str) return 1;   /* Windows: flush the cache */
    if (!app || !file) return 0;
    pthread_mutex_lock(&ini_lock);
    char *path = map_path(file);
    inifile f;
    if (!load_file(path, &f)) { f.data = malloc(1); f.len = 0; f.utf16 = 0; }
    const char *eol = "\r\n";
    if (f.len > 0 && memchr(f.data, '\n', f.len) && !memmem(f.data, f.len, "\r\n", 2)) eol = "\n";
    char *sec = w16_to_utf8(app);
    char *k = key ? w16_to_utf8(key) : NULL;
    char *v = str ? w16_to_utf8(str) : NULL;
    int changed = 0, ok = 1;
    size_t hdr, body, send, last;
    int has_sec = find_section(&f, sec, &hdr, &body, &send, &last);

    if (!k) {                                   /* delete the section */
        if (has_sec) { splice(&f, hdr, send, "", 0); changed = 1; }
    } else {
        size_t ls = 0, le = 0; int has_key = 0;
        if (has_sec) {
            span ln; size_t pos = body, ks, ke, vs, ve;
            while (pos < send && next_line(&f, pos, &ln)) {
                if (key_value(&f, &ln, &ks, &ke, &vs, &ve) && name_eq(f.data + ks, ke - ks, k)) {
                    has_key = 1; ls = ln.start; le = ln.next; break;
                }
                pos = ln.next;
            }
        }
        size_t kl = strlen(k), vl = v ? strlen(v) : 0, el = strlen(eol);
        char *line = malloc(kl + vl + el + 2);
        memcpy(line, k, kl); line[kl] = '='; memcpy(line + kl + 1, v ? v : "", vl);
        memcpy(line + kl + 1 + vl, eol, el);
        size_t linelen = kl + 1 + vl + el;
        if (!v) {                               /* delete the key */
            if (has_key) { splice(&f, ls, le, "", 0); changed = 1; }
        } else if (has_key) {
            splice(&f, ls, le, line, linelen); changed = 1;
        } else if (has_sec) {
            /* insert after the section's last non-blank line; make sure it ends with EOL */
            if (last > 0 && f.data[last - 1] != '\n') { splice(&f, last, last, eol, el); last += el; }
            splice(&f, last, last, line, linelen); changed = 1;
        } else {                                /* new section at the end */
            size_t sl = strlen(sec);
            char *blk = malloc(sl + linelen + 2 * el + 3);
            size_t b = 0;
            if (f.len > 0 && f.data[f.len - 1] != '\n') { memcpy(blk, eol, el); b += el; }
            blk[b++] = '['; memcpy(blk + b, sec, sl); b += sl; blk[b++] = ']';
            memcpy(blk + b, eol, el); b += el;
            memcpy(blk + b, line, linelen); b += linelen;
            splice(&f, f.len, f.len, blk, b);
            free(blk); changed = 1;
        }
        free(line);
    }
    if (changed) ok = save_file(path, &f);
    free(sec); free(k); free(v); free(path); free(f.data);
    pthread_mutex_unlock(&ini_lock);
    return ok ? 1 : 0;
}

/* CharSet.Unicode without ExactSpelling: export the plain names too. */
EXPORT uint32_t GetPrivateProfileString(const wchar16 *a, const wchar16 *k, const wchar16 *d, wchar16 *b, uint32_t n, const wchar16 *f)
    __attribute__((alias("GetPrivateProfileStringW")));
EXPORT int32_t WritePrivateProfileString(const wchar16 *a, const wchar16 *k, const wchar16 *s, const wchar16 *f)
    __attribute__((alias("WritePrivateProfileStringW")));

/* ---------- timing ---------- */

/* DWORD GetTickCount(void): milliseconds since boot, wrapping at 2^32. */
EXPORT uint32_t GetTickCount(void)
{
    struct timespec ts;
#ifdef CLOCK_BOOTTIME
    if (clock_gettime(CLOCK_BOOTTIME, &ts) != 0)
#endif
        clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)((uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u);
}

/* MMRESULT timeBeginPeriod/timeEndPeriod(UINT): nothing to set on Linux; TIMERR_NOERROR. */
EXPORT uint32_t timeBeginPeriod(uint32_t period) { (void)period; return 0; }
EXPORT uint32_t timeEndPeriod(uint32_t period) { (void)period; return 0; }

/* ---------- system ---------- */

/* BOOL SetLocalTime(const SYSTEMTIME*): the program may not change this machine's clock, so
 * this fails (FALSE). src declares the result As Long, hence 64 bits. */
EXPORT int64_t SetLocalTime(const void *st) { (void)st; return 0; }

/* BOOL IsNetworkAlive(LPDWORD flags): reports a LAN connection (NETWORK_ALIVE_LAN = 1). */
EXPORT int32_t IsNetworkAlive(uint32_t *flags)
{
    if (flags) *flags = 1;
    return 1;
}
