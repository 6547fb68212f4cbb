/* Stand-in for the two Windows kernel32 INI-file functions that Module1 declares,
 * GetPrivateProfileStringA and WritePrivateProfileStringA, for running under Mono on Linux.
 * Build: gcc -shared -fPIC -o stubs/libkernel32.so stubs/kernel32.c
 * Load:  LD_PRELOAD=/full/path/to/stubs/libkernel32.so mono ctestwin2zlog.exe */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* The file name with each \ turned into /, as Windows reads it. */
static char *unix_path(const char *file)
{
    char *path = strdup(file), *p;
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    return path;
}

/* The whole file, ended with a null; NULL where it cannot be read. */
static char *read_all(const char *path)
{
    FILE *in = fopen(path, "rb");
    char *text;
    long size;
    if (!in)
        return NULL;
    fseek(in, 0, SEEK_END);
    size = ftell(in);
    rewind(in);
    text = malloc(size + 1);
    text[fread(text, 1, size, in)] = '\0';
    fclose(in);
    return text;
}

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s))
        s++;
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Splits a copy of one line: 1 for [name], 2 for name=value, 0 for anything else. */
static int parse(char *line, char **name, char **value)
{
    char *s = trim(line), *end;
    if (*s == '[' && (end = strchr(s, ']'))) {
        *end = '\0';
        *name = trim(s + 1);
        return 1;
    }
    if ((end = strchr(s, '='))) {
        *end = '\0';
        *name = trim(s);
        *value = trim(end + 1);
        return 2;
    }
    return 0;
}

/* The length of the line at text, without its line break; *next is where the next one starts. */
static size_t next_line(char *text, char **next)
{
    size_t len = strcspn(text, "\n");
    *next = text + len + (text[len] == '\n');
    return len;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char *path = unix_path(file), *text = read_all(path), *line, *next, *copy = NULL;
    char *name, *value;
    const char *found = def ? def : "";
    int in_section = 0, kind, n;
    for (line = text; line && *line; line = next) {
        size_t len = next_line(line, &next);
        free(copy);
        copy = strndup(line, len);
        kind = parse(copy, &name, &value);
        if (kind == 1)
            in_section = !strcasecmp(name, section);
        else if (kind == 2 && in_section && !strcasecmp(name, key)) {
            found = value;
            break;
        }
    }
    n = strlen(found) < (size_t)size - 1 ? (int)strlen(found) : size - 1;
    memcpy(buffer, found, n);
    buffer[n] = '\0';
    free(copy);
    free(text);
    free(path);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *path = unix_path(file), *text = read_all(path), *line, *next, *copy, *name, *ignored;
    FILE *out = fopen(path, "w");
    int in_section = 0, done = 0, kind, line_open = 0;
    if (!out) {
        free(text);
        free(path);
        return 0;
    }
    for (line = text; line && *line; line = next) {
        size_t len = next_line(line, &next);
        copy = strndup(line, len);
        kind = parse(copy, &name, &ignored);
        if (kind == 1) {
            if (in_section && !done) {
                fprintf(out, "%s=%s\n", key, value);
                done = 1;
            }
            in_section = !strcasecmp(name, section);
        }
        if (kind == 2 && in_section && !done && !strcasecmp(name, key)) {
            fprintf(out, "%s=%s\n", key, value);
            done = 1;
        } else {
            fwrite(line, 1, next - line, out);
            line_open = line[len] != '\n';
        }
        free(copy);
    }
    if (!done) {
        if (line_open)
            fputc('\n', out);
        if (!in_section)
            fprintf(out, "[%s]\n", section);
        fprintf(out, "%s=%s\n", key, value);
    }
    free(text);
    free(path);
    return fclose(out) == 0;
}
