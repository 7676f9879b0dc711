/* Stand-in for the Windows kernel32 DLL: the INI file calls that UtilidadesNET.Archivos makes,
   with the Windows rules. A NULL key deletes the section, a NULL value deletes the key, a NULL
   section lists the section names, a NULL key lists the section's keys; each item ends in NUL and
   the list in a second NUL; names match ignoring case. Built as libkernel32.so. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *text, **line;
static int count;

static void load(const char *file)
{
    FILE *f = fopen(file, "rb");
    long size = 0;
    if (f) { fseek(f, 0, SEEK_END); size = ftell(f); rewind(f); }
    text = calloc(size + 1, 1);
    line = calloc(size + 4, sizeof *line);
    count = 0;
    if (f) { size = fread(text, 1, size, f); fclose(f); }
    for (char *p = text; *p; count++) {
        line[count] = p;
        p += strcspn(p, "\n");
        if (*p) *p++ = 0;
        line[count][strcspn(line[count], "\r")] = 0;
    }
}

static void unload(void)
{
    free(text);
    free(line);
}

static int section(const char *name)
{
    size_t n = strlen(name);
    for (int i = 0; i < count; i++)
        if (line[i][0] == '[' && strncasecmp(line[i] + 1, name, n) == 0 && line[i][n + 1] == ']') return i;
    return -1;
}

/* The line after the last one of the section that starts at s. */
static int section_end(int s)
{
    while (++s < count && line[s][0] != '[') ;
    return s;
}

static int key_line(int s, int e, const char *key)
{
    size_t n = strlen(key);
    while (++s < e)
        if (strncasecmp(line[s], key, n) == 0 && line[s][n] == '=') return s;
    return -1;
}

static void move_lines(int from, int to)
{
    memmove(line + to, line + from, (count - from) * sizeof *line);
    count += to - from;
}

/* Copies the lines from a to e as a list, each item cut at the first character of cut. */
static int list(int a, int e, int names, const char *cut, char *buf, int size)
{
    int at = 0;
    for (; a < e; a++) {
        char *item = line[a] + names;
        if (!*line[a] || (names && *line[a] != '[')) continue;
        item[strcspn(item, cut)] = 0;
        int n = strlen(item);
        if (at + n + 2 > size) break;
        memcpy(buf + at, item, n + 1);
        at += n + 1;
    }
    buf[at] = 0;
    return at;
}

int WritePrivateProfileStringA(const char *sec, const char *key, const char *val, const char *file)
{
    char head[1024], item[4096];
    load(file);
    int s = section(sec), e = s < 0 ? count : section_end(s), k = s < 0 || !key ? -1 : key_line(s, e, key);
    if (!key) {
        if (s >= 0) move_lines(e, s);
    } else if (!val) {
        if (k >= 0) move_lines(k + 1, k);
    } else {
        snprintf(item, sizeof item, "%s=%s", key, val);
        if (k >= 0) {
            line[k] = item;
        } else {
            if (s < 0) {
                snprintf(head, sizeof head, "[%s]", sec);
                line[count++] = head;
                e = count;
            }
            move_lines(e, e + 1);
            line[e] = item;
        }
    }
    FILE *f = fopen(file, "w");
    for (int i = 0; f && i < count; i++) fprintf(f, "%s\n", line[i]);
    if (f) fclose(f);
    unload();
    return f != NULL;
}

int GetPrivateProfileStringA(const char *sec, const char *key, const char *def, char *buf, int size, const char *file)
{
    int at;
    load(file);
    int s = sec ? section(sec) : -1, e = s < 0 ? s : section_end(s);
    if (!sec) {
        at = list(0, count, 1, "]", buf, size);
    } else if (!key) {
        at = list(s + 1, e, 0, "=", buf, size);
    } else {
        int k = s < 0 ? -1 : key_line(s, e, key);
        const char *v = k < 0 ? (def ? def : "") : strchr(line[k], '=') + 1;
        at = strlen(v) < (size_t)size ? (int)strlen(v) : size - 1;
        memcpy(buf, v, at);
        buf[at] = 0;
    }
    unload();
    return at;
}

int GetPrivateProfileSectionA(const char *sec, char *buf, int size, const char *file)
{
    load(file);
    int s = section(sec), at = list(s + 1, s < 0 ? s : section_end(s), 0, "", buf, size);
    unload();
    return at;
}
