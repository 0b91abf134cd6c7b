/*
 * Stand-in for the two kernel32 functions that ClsIni (src/Data_IO.vb) declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA. kernel32 is a Windows DLL that
 * can't be had here; Mono finds this library as "kernel32" when it lies beside the exe as
 * libkernel32.so. Build: cc -shared -fPIC -o libkernel32.so profile.c
 *
 * Sections and keys are found without regard to case. Strings arrive as UTF-8 and the file
 * keeps them as they come. A path may hold backslashes; they are read as folder separators.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* The file's name with backslashes turned into slashes. */
static char *unix_path(const char *path)
{
    char *p = strdup(path);
    for (char *c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

/* The whole file as one string, or NULL when it can't be read. */
static char *read_all(const char *path, size_t *len)
{
    FILE *f = fopen(path, "rb");
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *text = malloc(size + 1);
    *len = fread(text, 1, size, f);
    text[*len] = '\0';
    fclose(f);
    return text;
}

/* Bounds of a line without its surrounding blanks. */
static void trim(const char **start, const char **end)
{
    while (*start < *end && isspace((unsigned char)**start))
        (*start)++;
    while (*end > *start && isspace((unsigned char)(*end)[-1]))
        (*end)--;
}

static int same(const char *start, const char *end, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(end - start) == n && strncasecmp(start, name, n) == 0;
}

/*
 * Walks the lines of text. For the section and key asked for, sets *section_end to the end of
 * the section's last non-blank line (or NULL when there is no such section), and *line and
 * *line_end to the key's whole line (or NULL when there is no such key).
 */
static void find(const char *text, const char *app, const char *key,
                 const char **section_end, const char **line, const char **line_end)
{
    int in_section = 0;
    *section_end = *line = *line_end = NULL;
    for (const char *p = text; *p;) {
        const char *eol = strchr(p, '\n');
        if (!eol)
            eol = p + strlen(p);
        const char *s = p, *e = eol;
        trim(&s, &e);
        if (s < e && *s == '[' && e[-1] == ']') {
            in_section = same(s + 1, e - 1, app);
            if (in_section)
                *section_end = *eol ? eol + 1 : eol;
        } else if (in_section && s < e) {
            *section_end = *eol ? eol + 1 : eol;
            const char *eq = memchr(s, '=', e - s);
            if (eq && !*line) {
                const char *ks = s, *ke = eq;
                trim(&ks, &ke);
                if (same(ks, ke, key)) {
                    *line = p;
                    *line_end = *eol ? eol + 1 : eol;
                }
            }
        }
        p = *eol ? eol + 1 : eol;
    }
}

unsigned int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                      char *buffer, unsigned int size, const char *file)
{
    if (!buffer || size == 0)
        return 0;
    const char *value = def ? def : "", *value_end = value + strlen(value);
    char *path = unix_path(file);
    size_t len;
    char *text = read_all(path, &len);
    free(path);
    if (text && app && key) {
        const char *section_end, *line, *line_end;
        find(text, app, key, &section_end, &line, &line_end);
        if (line) {
            value = strchr(line, '=') + 1;
            value_end = line_end;
            trim(&value, &value_end);
        }
    }
    size_t n = value_end - value;
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    free(text);
    return (unsigned int)n;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    if (!app || !key || !value)
        return 0;
    char *path = unix_path(file);
    size_t len = 0;
    char *text = read_all(path, &len);
    if (!text)
        text = calloc(1, 1);
    const char *section_end, *line, *line_end;
    find(text, app, key, &section_end, &line, &line_end);

    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    if (line) {
        /* Replace the key's line. */
        fwrite(text, 1, line - text, f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(line_end, f);
    } else if (section_end) {
        /* Add the key after the section's last entry. */
        fwrite(text, 1, section_end - text, f);
        if (section_end > text && section_end[-1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(section_end, f);
    } else {
        /* Append the section at the end. */
        fputs(text, f);
        if (len > 0 && text[len - 1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", app, key, value);
    }
    free(text);
    return fclose(f) == 0;
}
