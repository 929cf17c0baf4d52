/* Stand-in for the two profile-string functions of Windows' kernel32 that modINI declares:
 * WritePrivateProfileStringW and GetPrivateProfileStringW, doing the INI work on the named file.
 * Built as libkernel32.so beside the assemblies, where Mono looks for "kernel32". Mono hands the
 * Strings of these Declare calls over as UTF-8 char*, and copies the buffer back as UTF-8. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Reads the whole file, or gives an empty text where there is none. */
static char *read_all(const char *path)
{
    FILE *f = fopen(path, "rb");
    long n = 0;
    char *text;
    if (f) {
        fseek(f, 0, SEEK_END);
        n = ftell(f);
        rewind(f);
    }
    text = calloc(n + 1, 1);
    if (f) {
        n = fread(text, 1, n, f);
        fclose(f);
    }
    return text;
}

/* Is the line at p, up to its end, "[section]", or "key=..." when key is given? Letter case and
 * white space around the name don't count. */
static const char *match(const char *p, const char *name, int section)
{
    size_t n = strlen(name);
    while (*p == ' ' || *p == '\t') p++;
    if (section && *p++ != '[') return NULL;
    if (strncasecmp(p, name, n) != 0) return NULL;
    p += n;
    while (*p == ' ' || *p == '\t') p++;
    if (*p != (section ? ']' : '=')) return NULL;
    return p + 1;
}

/* The start of the next line, or the end of the text. */
static const char *next_line(const char *p)
{
    const char *n = strchr(p, '\n');
    return n ? n + 1 : p + strlen(p);
}

/* Finds key in section. Gives the start of the key's line (or NULL) in *line, and where a new
 * key of the section goes (NULL when the section is absent) in *end. */
static void find(const char *text, const char *section, const char *key, const char **line, const char **end)
{
    const char *p = text, *q;
    int inside = 0;
    *line = *end = NULL;
    for (; *p; p = next_line(p)) {
        for (q = p; *q == ' ' || *q == '\t'; q++);
        if (*q == '[') {
            if (inside) return;
            inside = match(p, section, 1) != NULL;
            if (inside) *end = next_line(p);
        } else if (inside) {
            if (!*line && match(p, key, 0)) *line = p;
            if (*q != '\r' && *q != '\n' && *q) *end = next_line(p);
        }
    }
}

int WritePrivateProfileStringW(const char *section, const char *key, const char *value, const char *path)
{
    char *text = read_all(path);
    const char *line, *end;
    FILE *f;
    find(text, section, key, &line, &end);
    f = fopen(path, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    if (line) {
        fwrite(text, 1, line - text, f);
        fprintf(f, "%s=%s\n%s", key, value, next_line(line));
    } else if (end) {
        fwrite(text, 1, end - text, f);
        if (end > text && end[-1] != '\n') fputc('\n', f);
        fprintf(f, "%s=%s\n%s", key, value, end);
    } else {
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n') fputc('\n', f);
        fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    }
    fclose(f);
    free(text);
    return 1;
}

int GetPrivateProfileStringW(const char *section, const char *key, const char *def, char *buffer, int size, const char *path)
{
    char *text = read_all(path);
    const char *line, *end, *value = def ? def : "";
    size_t n;
    int i, chars = 0;
    find(text, section, key, &line, &end);
    if (line) {
        value = match(line, key, 0);
        while (*value == ' ' || *value == '\t') value++;
    }
    n = strcspn(value, "\r\n");
    while (n > 0 && (value[n - 1] == ' ' || value[n - 1] == '\t')) n--;
    if (size <= 0) n = 0;
    else if (n > (size_t)size - 1) {
        /* Cut at the buffer's size, and not inside a character's UTF-8 bytes */
        n = size - 1;
        while (n > 0 && (value[n] & 0xC0) == 0x80) n--;
    }
    memcpy(buffer, value, n);
    if (size > 0) buffer[n] = 0;
    for (i = 0; i < (int)n; i++)
        if ((buffer[i] & 0xC0) != 0x80) chars++;
    free(text);
    return chars;
}
