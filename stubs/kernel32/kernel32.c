/*
 * Stand-in for the three INI functions of the Windows kernel32.dll that ConfigBase imports
 * (GetPrivateProfileStringA, WritePrivateProfileStringA, GetPrivateProfileSectionA), so that
 * visDBEngine.ini, LocalControl.ini and AppControl.ini can be read and written under Mono.
 * Built as libkernel32.so beside each program's assemblies (Directory.Build.targets).
 * Sections and keys match ignoring case; values come back trimmed; ';' starts a comment line.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <unistd.h>

typedef struct { char *text; long len; } ini_file;

/* Reads the whole of an open file. Like Windows, each call sees a file that no other write is
   changing: readers hold a shared lock, a write an exclusive one. */
static void read_open_file(FILE *fp, ini_file *f)
{
    fseek(fp, 0, SEEK_END); f->len = ftell(fp); fseek(fp, 0, SEEK_SET);
    f->text = malloc(f->len + 1);
    f->len = (long)fread(f->text, 1, f->len, fp);
    f->text[f->len] = 0;
}

static int read_file(const char *name, ini_file *f)
{
    FILE *fp = fopen(name, "rb");
    f->text = NULL; f->len = 0;
    if (!fp) return 0;
    flock(fileno(fp), LOCK_SH);
    read_open_file(fp, f);
    fclose(fp);
    return 1;
}

/* The trimmed content of the line starting at pos: [*start, *end). Returns the next line's start. */
static long next_line(const ini_file *f, long pos, long *start, long *end)
{
    long eol = pos;
    while (eol < f->len && f->text[eol] != '\n') eol++;
    *start = pos; *end = eol;
    while (*start < *end && isspace((unsigned char)f->text[*start])) (*start)++;
    while (*end > *start && isspace((unsigned char)f->text[*end - 1])) (*end)--;
    return eol < f->len ? eol + 1 : eol;
}

static int same(const char *a, long alen, const char *b)
{
    return (long)strlen(b) == alen && strncasecmp(a, b, alen) == 0;
}

/* A "[name]" line: 1 when it names the section, 0 for another section, -1 when it is no header. */
static int header_is(const char *s, long n, const char *section)
{
    long a = 1, b = n - 1;
    if (n < 2 || s[0] != '[' || s[n - 1] != ']') return -1;
    while (a < b && isspace((unsigned char)s[a])) a++;
    while (b > a && isspace((unsigned char)s[b - 1])) b--;
    return same(s + a, b - a, section);
}

/* Finds the key's line in the section; gives the line's bounds and the value's bounds.
   *after_section is where a new key of the section goes (or -1 when the section is missing). */
static int find_key(const ini_file *f, const char *section, const char *key,
                    long *line_start, long *line_end, long *value_start, long *value_end, long *after_section)
{
    long pos = 0, s, e, next;
    int in_section = 0;
    *after_section = -1;
    while (pos < f->len) {
        next = next_line(f, pos, &s, &e);
        int header = header_is(f->text + s, e - s, section);
        if (header >= 0) {
            in_section = header;
            if (in_section) *after_section = next;
        } else if (in_section && e > s && f->text[s] != ';') {
            *after_section = next;
            char *eq = memchr(f->text + s, '=', e - s);
            if (eq) {
                long k = eq - f->text;
                while (k > s && isspace((unsigned char)f->text[k - 1])) k--;
                if (same(f->text + s, k - s, key)) {
                    *line_start = s; *line_end = e;
                    *value_start = eq - f->text + 1; *value_end = e;
                    while (*value_start < e && isspace((unsigned char)f->text[*value_start])) (*value_start)++;
                    return 1;
                }
            }
        }
        pos = next;
    }
    return 0;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file_name)
{
    ini_file f;
    long ls, le, vs, ve, after;
    const char *value = def ? def : "";
    long len = (long)strlen(value);
    if (size <= 0) return 0;
    if (read_file(file_name, &f) && find_key(&f, section, key, &ls, &le, &vs, &ve, &after)) {
        value = f.text + vs; len = ve - vs;
    } else {
        while (len > 0 && isspace((unsigned char)value[len - 1])) len--;
    }
    if (len > size - 1) len = size - 1;
    memcpy(buffer, value, len);
    buffer[len] = 0;
    free(f.text);
    return (int)len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file_name)
{
    ini_file f;
    long ls, le, vs, ve, after, at, cut;
    FILE *fp = fopen(file_name, "r+b");
    if (!fp) fp = fopen(file_name, "w+b");
    if (!fp) return 0;
    flock(fileno(fp), LOCK_EX);
    read_open_file(fp, &f);
    const char *nl = strstr(f.text, "\r\n") ? "\r\n" : "\n";
    char *insert = malloc(strlen(section) + strlen(key) + strlen(value) + 16);
    if (find_key(&f, section, key, &ls, &le, &vs, &ve, &after)) {
        at = ls; cut = le - ls;
        sprintf(insert, "%s=%s", key, value);
    } else if (after >= 0) {
        at = after; cut = 0;
        sprintf(insert, "%s%s=%s%s", (at > 0 && f.text[at - 1] != '\n') ? nl : "", key, value, nl);
    } else {
        at = f.len; cut = 0;
        sprintf(insert, "%s[%s]%s%s=%s%s", (at > 0 && f.text[at - 1] != '\n') ? nl : "", section, nl, key, value, nl);
    }
    rewind(fp);
    int ok = fwrite(f.text, 1, at, fp) == (size_t)at
          && fputs(insert, fp) >= 0
          && fwrite(f.text + at + cut, 1, f.len - at - cut, fp) == (size_t)(f.len - at - cut)
          && fflush(fp) == 0
          && ftruncate(fileno(fp), ftell(fp)) == 0;
    ok = (fclose(fp) == 0) && ok;
    free(f.text); free(insert);
    return ok;
}

int GetPrivateProfileSectionA(const char *section, char *buffer, int size, const char *file_name)
{
    ini_file f;
    long pos = 0, s, e, n = 0;
    int in_section = 0;
    if (size < 2) return 0;
    if (read_file(file_name, &f)) {
        while (pos < f.len) {
            pos = next_line(&f, pos, &s, &e);
            int header = header_is(f.text + s, e - s, section);
            if (header >= 0) { in_section = header; continue; }
            if (!in_section || e == s || f.text[s] == ';') continue;
            if (n + (e - s) + 2 > size) {
                /* cut: what fits, then the two closing NULs */
                long room = size - 2 - n;
                if (room > 0) { memcpy(buffer + n, f.text + s, room); n += room; }
                buffer[n] = 0; buffer[n + 1] = 0;
                free(f.text);
                return size - 2;
            }
            memcpy(buffer + n, f.text + s, e - s);
            n += e - s;
            buffer[n++] = 0;
        }
    }
    buffer[n] = 0;
    free(f.text);
    return (int)n;
}
