/* Stand-in for the two Windows profile functions of kernel32.dll that src/Iniwork.vb calls,
   GetPrivateProfileStringW and WritePrivateProfileStringW, which Linux lacks. Mono loads this
   library for kernel32.dll through the <dllmap> in src/App.config and passes every string as
   UTF-8, both ways. Profile-file rules: "[section]" headers and "key=value" lines, names matched
   without regard to case, "\" as the path separator. A file that begins with the UTF-16LE
   byte-order mark is read and written as UTF-16LE, any other file as UTF-8. */
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *convert(const char *to, const char *from, const char *in, size_t len, size_t *outlen)
{
    size_t cap = len * 2 + 4, left = cap;
    char *out = malloc(cap), *dst = out, *src = (char *)in;
    iconv_t cd = iconv_open(to, from);
    iconv(cd, &src, &len, &dst, &left);
    iconv_close(cd);
    *outlen = cap - left;
    return out;
}

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

/* The file's text as NUL-terminated UTF-8; NULL when it can't be read. */
static char *load(const char *path, int *unicode)
{
    char *name = unix_path(path), *buf, *text;
    FILE *f = fopen(name, "rb");
    long n;
    size_t len;
    free(name);
    *unicode = 0;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    buf = malloc(n + 1);
    n = fread(buf, 1, n, f);
    fclose(f);
    if (n >= 2 && (unsigned char)buf[0] == 0xFF && (unsigned char)buf[1] == 0xFE) {
        *unicode = 1;
        text = convert("UTF-8", "UTF-16LE", buf + 2, n - 2, &len);
        free(buf);
    } else {
        len = n;
        text = buf;
        if (n >= 3 && memcmp(buf, "\xEF\xBB\xBF", 3) == 0) memmove(text, buf + 3, len -= 3);
    }
    text = realloc(text, len + 1);
    text[len] = 0;
    return text;
}

static int save(const char *path, const char *text, int unicode)
{
    char *name = unix_path(path), *data = (char *)text;
    FILE *f = fopen(name, "wb");
    size_t len = strlen(text);
    int ok;
    free(name);
    if (!f) return 0;
    if (unicode) {
        fwrite("\xFF\xFE", 1, 2, f);
        data = convert("UTF-16LE", "UTF-8", text, len, &len);
    }
    ok = fwrite(data, 1, len, f) == len;
    if (data != text) free(data);
    return fclose(f) == 0 && ok;
}

static int same(const char *a, size_t alen, const char *b)
{
    return alen == strlen(b) && strncasecmp(a, b, alen) == 0;
}

static void trim(const char **s, const char **e)
{
    while (*s < *e && (**s == ' ' || **s == '\t')) (*s)++;
    while (*e > *s && ((*e)[-1] == ' ' || (*e)[-1] == '\t')) (*e)--;
}

/* Where a key stands in the text. Offsets are -1 where nothing was found; end_of_section is
   the end of the section's last non-blank line. */
typedef struct { long line, line_end, value, value_end, end_of_section; } Place;

static Place find(const char *text, const char *section, const char *key)
{
    Place p = { -1, -1, -1, -1, -1 };
    const char *line = text;
    int inside = 0;
    while (*line) {
        const char *end = line + strcspn(line, "\r\n"), *s = line, *e = end, *eq;
        trim(&s, &e);
        if (s < e && *s == '[') {
            const char *close = memchr(s, ']', e - s), *ns = s + 1, *ne = close ? close : e;
            trim(&ns, &ne);
            inside = same(ns, ne - ns, section);
            if (inside && p.end_of_section < 0) p.end_of_section = end - text;
        } else if (inside && s < e) {
            p.end_of_section = end - text;
            eq = memchr(s, '=', e - s);
            if (eq && p.line < 0) {
                const char *ks = s, *ke = eq, *vs = eq + 1, *ve = e;
                trim(&ks, &ke);
                trim(&vs, &ve);
                if (same(ks, ke - ks, key)) {
                    p.line = line - text;
                    p.line_end = end - text;
                    p.value = vs - text;
                    p.value_end = ve - text;
                }
            }
        }
        line = end;
        if (*line == '\r') line++;
        if (*line == '\n') line++;
    }
    return p;
}

int GetPrivateProfileStringW(const char *section, const char *key, const char *deflt,
                             char *returned, int size, const char *file)
{
    int unicode;
    char *text = load(file, &unicode);
    const char *value = deflt ? deflt : "";
    size_t len = strlen(value);
    if (size <= 0) return 0;
    if (text) {
        Place p = find(text, section, key);
        if (p.value >= 0) {
            value = text + p.value;
            len = p.value_end - p.value;
        }
    }
    if (len > (size_t)size - 1) len = size - 1;
    memcpy(returned, value, len);
    returned[len] = 0;
    free(text);
    return (int)len;
}

int WritePrivateProfileStringW(const char *section, const char *key, const char *value,
                               const char *file)
{
    int unicode, ok;
    char *text = load(file, &unicode), *out;
    size_t cut, resume, tlen;
    Place p;
    if (!text) text = strdup("");
    tlen = strlen(text);
    p = find(text, section, key);
    out = malloc(tlen + strlen(section) + strlen(key) + strlen(value) + 16);
    if (p.line >= 0) {
        cut = p.line;
        resume = p.line_end;
        sprintf(out, "%.*s%s=%s%s", (int)cut, text, key, value, text + resume);
    } else if (p.end_of_section >= 0) {
        cut = p.end_of_section;
        sprintf(out, "%.*s\r\n%s=%s%s", (int)cut, text, key, value, text + cut);
    } else {
        const char *gap = tlen && text[tlen - 1] != '\n' ? "\r\n" : "";
        sprintf(out, "%s%s[%s]\r\n%s=%s\r\n", text, gap, section, key, value);
    }
    ok = save(file, out, unicode);
    free(text);
    free(out);
    return ok;
}
