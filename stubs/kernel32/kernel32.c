/* Stand-in for the two INI functions of Windows' kernel32.dll that txtFileIO declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA, for a section and a key as Windows
 * documents them. Files hold [section] lines and key=value lines; names match without case.
 * ADONet.dll.config maps kernel32.DLL to this library for Mono. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *read_all(const char *path) {
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *buf = malloc(n + 1);
    size_t got = fread(buf, 1, n, f);
    buf[got] = 0;
    fclose(f);
    return buf;
}

static char *trim(char *s, char *end) {
    while (s < end && isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *end = 0;
    return s;
}

/* Walks the lines of text; for each key line calls back with its section, key, value and the
 * line's bounds. Returns 1 when the callback asks to stop. */
typedef int (*line_fn)(const char *section, const char *key, const char *value,
                       const char *line, const char *next, void *ctx);

static int walk(const char *text, line_fn fn, void *ctx) {
    char section[1024] = "";
    const char *p = text;
    while (*p) {
        const char *eol = strchr(p, '\n');
        const char *next = eol ? eol + 1 : p + strlen(p);
        size_t len = (size_t)(next - p);
        char *copy = malloc(len + 1);
        memcpy(copy, p, len);
        copy[len] = 0;
        char *s = trim(copy, copy + len);
        char *eq = strchr(s, '=');
        int stop = 0;
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close) snprintf(section, sizeof section, "%s", trim(s + 1, close));
        } else if (eq && *s != ';') {
            *eq = 0;
            char *key = trim(s, eq);
            char *value = trim(eq + 1, eq + 1 + strlen(eq + 1));
            stop = fn(section, key, value, p, next, ctx);
        }
        free(copy);
        if (stop) return 1;
        p = next;
    }
    return 0;
}

struct find { const char *section, *key; const char *line, *next; char value[4096]; int found; };

static int find_key(const char *section, const char *key, const char *value,
                    const char *line, const char *next, void *ctx) {
    struct find *f = ctx;
    if (strcasecmp(section, f->section) || strcasecmp(key, f->key)) return 0;
    snprintf(f->value, sizeof f->value, "%s", value);
    f->line = line;
    f->next = next;
    f->found = 1;
    return 1;
}

unsigned int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                      char *out, unsigned int size, const char *file) {
    if (!out || size == 0) return 0;
    struct find f = { app ? app : "", key ? key : "" };
    char *text = read_all(file);
    if (text) walk(text, find_key, &f);
    free(text);
    const char *value = f.found ? f.value : (def ? def : "");
    size_t n = strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = 0;
    return (unsigned int)n;
}

/* Finds where a section's lines end: the next [section] line or the end of the text. */
static const char *section_end(const char *text, const char *app, int *found) {
    const char *p = text, *end = NULL;
    *found = 0;
    while (*p) {
        const char *q = p;
        while (*q == ' ' || *q == '\t') q++;
        const char *eol = strchr(p, '\n');
        const char *next = eol ? eol + 1 : p + strlen(p);
        if (*q == '[') {
            if (*found) return p;
            const char *close = memchr(q, ']', (size_t)(next - q));
            size_t n = close ? (size_t)(close - q - 1) : 0;
            if (close && strlen(app) == n && strncasecmp(q + 1, app, n) == 0) *found = 1;
        }
        p = next;
        end = p;
    }
    return *found ? end : NULL;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file) {
    if (!app || !key || !file) return 0;
    char *text = read_all(file);
    if (!text) text = calloc(1, 1);
    struct find f = { app, key };
    walk(text, find_key, &f);
    FILE *out = fopen(file, "wb");
    if (!out) { free(text); return 0; }
    if (f.found) {
        /* Replace the key's line, or drop it when the value is NULL. */
        fwrite(text, 1, (size_t)(f.line - text), out);
        if (value) fprintf(out, "%s=%s\r\n", key, value);
        fputs(f.next, out);
    } else if (value) {
        int found;
        const char *end = section_end(text, app, &found);
        if (found) {
            fwrite(text, 1, (size_t)(end - text), out);
            if (end > text && end[-1] != '\n') fputs("\r\n", out);
            fprintf(out, "%s=%s\r\n", key, value);
            fputs(end, out);
        } else {
            fputs(text, out);
            if (*text && text[strlen(text) - 1] != '\n') fputs("\r\n", out);
            fprintf(out, "[%s]\r\n%s=%s\r\n", app, key, value);
        }
    } else {
        fputs(text, out);
    }
    fclose(out);
    free(text);
    return 1;
}
