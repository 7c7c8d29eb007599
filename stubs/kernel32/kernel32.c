/*
 * Stand-in for the two Windows kernel32 profile (INI file) functions that KHData declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA. Windows DLLs are not to be had on
 * Linux, so the build compiles this file into libkernel32.so beside the assemblies, where Mono
 * finds it for "kernel32". It reads and writes plain INI files: [section] headers and key=value
 * lines, sections and keys matched without regard to case, blanks around values trimmed.
 * Backslashes in a file's path stand for slashes.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* The file's path with backslashes turned into slashes; the caller frees it. */
static char *unix_path(const char *path)
{
    char *p, *s = strdup(path);
    for (p = s; *p; p++)
        if (*p == '\\')
            *p = '/';
    return s;
}

/* The whole file as a string, or NULL when it cannot be read; the caller frees it. */
static char *read_file(const char *path)
{
    char *data, *name = unix_path(path);
    FILE *f = fopen(name, "rb");
    long size;
    free(name);
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    data = malloc(size + 1);
    size = (long)fread(data, 1, size, f);
    data[size] = '\0';
    fclose(f);
    return data;
}

/* Trims blanks on both sides of [*start, *end). */
static void trim(const char **start, const char **end)
{
    while (*start < *end && isspace((unsigned char)**start))
        (*start)++;
    while (*end > *start && isspace((unsigned char)(*end)[-1]))
        (*end)--;
}

/* Whether the text [start, end) equals name, without regard to case. */
static int same(const char *start, const char *end, const char *name)
{
    size_t len = (size_t)(end - start);
    return strlen(name) == len && strncasecmp(start, name, len) == 0;
}

/* Looks for key in section. Returns 1 when found, with the value's trimmed span. Always gives,
 * through section_end, where the section's last key line ends (NULL when there is no section),
 * and through line_start and line_end the bounds of the key's line. */
static int find_key(const char *data, const char *section, const char *key, const char **value,
                    const char **value_end, const char **line_start, const char **line_end,
                    const char **section_end)
{
    const char *line = data;
    int in_section = 0;
    *section_end = NULL;
    while (*line) {
        const char *next = strchr(line, '\n');
        const char *stop = next ? next : line + strlen(line);
        const char *start = line, *end = stop;
        trim(&start, &end);
        if (start < end && *start == '[') {
            const char *name = start + 1, *name_end = memchr(name, ']', (size_t)(end - name));
            if (!name_end)
                name_end = end;
            trim(&name, &name_end);
            in_section = same(name, name_end, section);
            if (in_section)
                *section_end = next ? next + 1 : stop;
        } else if (in_section && start < end && *start != ';') {
            const char *equals = memchr(start, '=', (size_t)(end - start));
            if (equals) {
                const char *key_end = equals, *val = equals + 1, *val_end = end;
                trim(&start, &key_end);
                if (same(start, key_end, key)) {
                    trim(&val, &val_end);
                    *value = val;
                    *value_end = val_end;
                    *line_start = line;
                    *line_end = stop;
                    return 1;
                }
            }
            *section_end = next ? next + 1 : stop;
        }
        line = next ? next + 1 : stop;
    }
    return 0;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *fallback,
                             char *buffer, int size, const char *path)
{
    const char *value = fallback ? fallback : "", *value_end, *line_start, *line_end, *section_end;
    char *data = path ? read_file(path) : NULL;
    size_t len;
    if (size <= 0)
        return 0;
    if (!data || !section || !key
        || !find_key(data, section, key, &value, &value_end, &line_start, &line_end, &section_end))
        value_end = value + strlen(value);
    len = (size_t)(value_end - value);
    if (len > (size_t)size - 1)
        len = (size_t)size - 1;
    memcpy(buffer, value, len);
    buffer[len] = '\0';
    free(data);
    return (int)len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *path)
{
    const char *val, *val_end, *line_start, *line_end, *section_end;
    char *data, *name;
    FILE *f;
    int ok;
    if (!section || !key || !value || !path)
        return 0;
    data = read_file(path);
    if (!data)
        data = calloc(1, 1);
    name = unix_path(path);
    f = fopen(name, "wb");
    free(name);
    if (!f) {
        free(data);
        return 0;
    }
    if (find_key(data, section, key, &val, &val_end, &line_start, &line_end, &section_end)) {
        fwrite(data, 1, (size_t)(line_start - data), f);
        fprintf(f, "%s=%s", key, value);
        fputs(line_end, f);
    } else if (section_end) {
        fwrite(data, 1, (size_t)(section_end - data), f);
        if (section_end > data && section_end[-1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(section_end, f);
    } else {
        fputs(data, f);
        if (*data && data[strlen(data) - 1] != '\n')
            fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    ok = ferror(f) == 0;
    ok = fclose(f) == 0 && ok;
    free(data);
    return ok;
}
