/*
 * Stand-in for the Windows DLL entry points that the project calls through P/Invoke and that
 * Mono on Linux cannot load. Mapped by <dllmap> in the .config files of the assemblies that
 * declare them. This file: kernel32's INI readers GetPrivateProfileString and
 * GetPrivateProfileSection (UTF-16 strings, as CharSet.Unicode hands them over), with the
 * Windows rules the callers rely on: case-insensitive section and key names, the default text
 * when a key is missing, the result cut to the buffer size, and a section returned as
 * NUL-separated "key=value" lines ending in a double NUL.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <ctype.h>

typedef uint16_t wchar16;

static size_t wlen(const wchar16 *s) { size_t n = 0; if (s) while (s[n]) n++; return n; }

/* A UTF-16 path with backslashes, as Windows writes it, to a UTF-8 Linux path. */
static char *path_from_w(const wchar16 *w)
{
    size_t n = wlen(w), o = 0;
    char *p = malloc(n * 3 + 1);
    for (size_t i = 0; i < n; i++) {
        unsigned c = w[i];
        if (c == '\\') c = '/';
        if (c < 0x80) p[o++] = (char)c;
        else if (c < 0x800) { p[o++] = 0xC0 | (c >> 6); p[o++] = 0x80 | (c & 0x3F); }
        else { p[o++] = 0xE0 | (c >> 12); p[o++] = 0x80 | ((c >> 6) & 0x3F); p[o++] = 0x80 | (c & 0x3F); }
    }
    p[o] = 0;
    return p;
}

/* Reads the whole file as UTF-16 code units: a UTF-16LE file by its BOM, any other file byte
 * for byte (each byte one character, which the callers turn back into their code page). */
static wchar16 *read_ini(const wchar16 *file, size_t *len)
{
    char *path = path_from_w(file);
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    unsigned char *b = malloc(n > 0 ? n : 1);
    n = (long)fread(b, 1, n, f);
    fclose(f);
    wchar16 *w = malloc((n + 1) * sizeof(wchar16));
    size_t o = 0;
    if (n >= 2 && b[0] == 0xFF && b[1] == 0xFE) {
        for (long i = 2; i + 1 < n; i += 2) w[o++] = b[i] | (b[i + 1] << 8);
    } else {
        long i = (n >= 3 && b[0] == 0xEF && b[1] == 0xBB && b[2] == 0xBF) ? 3 : 0;
        for (; i < n; i++) w[o++] = b[i];
    }
    free(b);
    w[o] = 0;
    *len = o;
    return w;
}

static int wspace(wchar16 c) { return c == ' ' || c == '\t' || c == '\r' || c == '\n'; }
static wchar16 wupper(wchar16 c) { return (c < 0x80) ? (wchar16)toupper(c) : c; }

/* Case-insensitive compare of s[0..n) with the NUL-terminated name. */
static int wsame(const wchar16 *s, size_t n, const wchar16 *name)
{
    if (wlen(name) != n) return 0;
    for (size_t i = 0; i < n; i++) if (wupper(s[i]) != wupper(name[i])) return 0;
    return 1;
}

/* One line of the file, without its line break and surrounding blanks. */
typedef struct { const wchar16 *p; size_t n; } span;

static int next_line(const wchar16 *text, size_t len, size_t *pos, span *line)
{
    if (*pos >= len) return 0;
    size_t s = *pos, e = s;
    while (e < len && text[e] != '\n') e++;
    *pos = e + 1;
    while (s < e && wspace(text[s])) s++;
    while (e > s && wspace(text[e - 1])) e--;
    line->p = text + s;
    line->n = e - s;
    return 1;
}

static int is_section(span l) { return l.n >= 2 && l.p[0] == '['; }

/* Moves *pos past the header of the named section; 0 when there is none. */
static int find_section(const wchar16 *text, size_t len, const wchar16 *app, size_t *pos)
{
    span l;
    *pos = 0;
    while (next_line(text, len, pos, &l)) {
        if (!is_section(l)) continue;
        size_t e = 1;
        while (e < l.n && l.p[e] != ']') e++;
        span name = { l.p + 1, e - 1 };
        while (name.n && wspace(name.p[0])) { name.p++; name.n--; }
        while (name.n && wspace(name.p[name.n - 1])) name.n--;
        if (wsame(name.p, name.n, app)) return 1;
    }
    return 0;
}

static unsigned copy_out(wchar16 *buf, unsigned size, const wchar16 *src, size_t n)
{
    if (!buf || size == 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(buf, src, n * sizeof(wchar16));
    buf[n] = 0;
    return (unsigned)n;
}

int32_t GetPrivateProfileStringW(const wchar16 *app, const wchar16 *key, const wchar16 *def,
                                 wchar16 *buf, int32_t size, const wchar16 *file)
{
    size_t len, pos;
    wchar16 *text = (app && key) ? read_ini(file, &len) : NULL;
    if (text && find_section(text, len, app, &pos)) {
        span l;
        while (next_line(text, len, &pos, &l) && !is_section(l)) {
            if (l.n == 0 || l.p[0] == ';') continue;
            size_t eq = 0;
            while (eq < l.n && l.p[eq] != '=') eq++;
            if (eq == l.n) continue;
            size_t kn = eq;
            while (kn && wspace(l.p[kn - 1])) kn--;
            if (!wsame(l.p, kn, key)) continue;
            span v = { l.p + eq + 1, l.n - eq - 1 };
            while (v.n && wspace(v.p[0])) { v.p++; v.n--; }
            if (v.n >= 2 && (v.p[0] == '"' || v.p[0] == '\'') && v.p[v.n - 1] == v.p[0]) { v.p++; v.n -= 2; }
            unsigned r = copy_out(buf, (unsigned)size, v.p, v.n);
            free(text);
            return (int32_t)r;
        }
    }
    free(text);
    size_t dn = wlen(def);
    while (dn && def[dn - 1] == ' ') dn--;
    return (int32_t)copy_out(buf, (unsigned)size, def ? def : (const wchar16 *)"\0\0", dn);
}

int32_t GetPrivateProfileSectionW(const wchar16 *app, wchar16 *buf, int32_t size, const wchar16 *file)
{
    size_t len, pos, o = 0;
    if (!buf || size < 2) return 0;
    wchar16 *text = read_ini(file, &len);
    if (text && find_section(text, len, app, &pos)) {
        span l;
        while (next_line(text, len, &pos, &l) && !is_section(l)) {
            if (l.n == 0 || l.p[0] == ';') continue;
            if (o + l.n + 2 > (size_t)size) {  /* cut off: the Windows result is size - 2 */
                size_t room = (size_t)size - 2 - o;
                memcpy(buf + o, l.p, room * sizeof(wchar16));
                buf[size - 2] = 0;
                buf[size - 1] = 0;
                free(text);
                return size - 2;
            }
            memcpy(buf + o, l.p, l.n * sizeof(wchar16));
            o += l.n;
            buf[o++] = 0;
        }
    }
    free(text);
    buf[o] = 0;
    if (o == 0 && size > 1) buf[1] = 0;
    return (int32_t)o;
}

int32_t GetPrivateProfileString(const wchar16 *a, const wchar16 *k, const wchar16 *d, wchar16 *b, int32_t n, const wchar16 *f)
{ return GetPrivateProfileStringW(a, k, d, b, n, f); }
int32_t GetPrivateProfileSection(const wchar16 *a, wchar16 *b, int32_t n, const wchar16 *f)
{ return GetPrivateProfileSectionW(a, b, n, f); }
