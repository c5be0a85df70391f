/* Stand-in for Windows' kernel32: only the two INI-file functions that ReadINI declares,
   GetPrivateProfileStringA and WritePrivateProfileStringA, for running under Mono (libkernel32.so). */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Narrows s..e to leave out surrounding spaces. */
static void trim(const char **s, const char **e)
{
    while (*s < *e && isspace((unsigned char)**s)) (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1])) (*e)--;
}

/* Whether s..e is name, case-insensitively, surrounding spaces ignored. */
static int same(const char *s, const char *e, const char *name)
{
    const char *ne = name + strlen(name);
    trim(&s, &e);
    trim(&name, &ne);
    return e - s == ne - name && strncasecmp(s, name, e - s) == 0;
}

/* Reads the file ('\' taken as '/', into path) and finds the line of key in section (*line..*end)
   and the end of the section's last line (*last); each is NULL where missing. */
static char *find(const char *file, const char *section, const char *key,
                  char **line, char **end, char **last, char *path)
{
    FILE *f;
    long n;
    size_t i;
    int in = 0;
    char *text, *at, *next, *s, *c;
    for (i = 0; file[i] && i < 4095; i++) path[i] = file[i] == '\\' ? '/' : file[i];
    path[i] = 0;
    *line = *end = *last = NULL;
    if (!(f = fopen(path, "rb"))) return calloc(1, 1);
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    text = malloc(n + 1);
    text[fread(text, 1, n, f)] = 0;
    fclose(f);
    for (at = text; *at; at = next) {
        next = strchr(at, '\n');
        next = next ? next + 1 : at + strlen(at);
        for (s = at; s < next && isspace((unsigned char)*s); s++) ;
        if (*s == '[') {
            c = memchr(s, ']', next - s);
            if ((in = c && same(s + 1, c, section))) *last = next;
        } else if (in && s < next) {
            *last = next;
            c = memchr(at, '=', next - at);
            if (c && !*line && same(at, c, key)) { *line = at; *end = next; }
        }
    }
    return text;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char path[4096], *line, *end, *last, *text = find(file, section, key, &line, &end, &last, path);
    const char *v = def ? def : "", *e = v + strlen(v);
    int n;
    if (line) { v = (char *)memchr(line, '=', end - line) + 1; e = end; }
    trim(&v, &e);
    n = (int)(e - v) < size - 1 ? (int)(e - v) : size - 1;
    if (n < 0) n = 0;
    memcpy(buf, v, n);
    if (size > 0) buf[n] = 0;
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char path[4096], *line, *end, *last, *text = find(file, section, key, &line, &end, &last, path);
    char *at = line ? line : last ? last : text + strlen(text);
    FILE *f = fopen(path, "wb");
    if (!f) { free(text); return 0; }
    fwrite(text, 1, at - text, f);
    if (at > text && at[-1] != '\n') fputc('\n', f);
    if (!line && !last) fprintf(f, "[%s]\n", section);
    fprintf(f, "%s=%s\n", key, value);
    fputs(line ? end : at, f);
    fclose(f);
    free(text);
    return 1;
}
