/* Stand-in for the kernel32.dll and shell32.dll entry points that FolderIconProMnu declares, which
   Windows has and this machine has not. GetPrivateProfileStringA and WritePrivateProfileStringA do
   real INI-file work; SHChangeNotify only reports the call on standard error. Mono reaches this
   library through the dllmap in FolderIconProMnu.dll.config. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Reads the whole file, with backslashes in its path taken as slashes; a missing file reads empty. */
static char *read_file(const char *file, char **path, size_t *length)
{
    char *c, *data;
    long size = 0;
    FILE *f;

    *path = strdup(file);
    for (c = *path; *c; c++)
        if (*c == '\\')
            *c = '/';
    f = fopen(*path, "rb");
    if (f && fseek(f, 0, SEEK_END) == 0)
        size = ftell(f);
    data = malloc(size + 1);
    if (f) {
        fseek(f, 0, SEEK_SET);
        size = fread(data, 1, size, f);
        fclose(f);
    }
    data[size] = 0;
    *length = size;
    return data;
}

static int blank(char c)
{
    return c == ' ' || c == '\t' || c == '\r';
}

/* Whether [s, e) is the header of the named section, the name matched regardless of case. */
static int is_section(const char *s, const char *e, const char *name)
{
    while (s < e && blank(*s))
        s++;
    while (e > s && blank(e[-1]))
        e--;
    return e - s >= 2 && *s == '[' && e[-1] == ']' && (size_t)(e - s - 2) == strlen(name)
        && strncasecmp(s + 1, name, strlen(name)) == 0;
}

/* Where the value starts when [s, e) is "key=value" for the named key, else NULL. */
static const char *key_value(const char *s, const char *e, const char *key)
{
    const char *eq = memchr(s, '=', e - s), *k = eq;

    if (!eq)
        return NULL;
    while (s < k && blank(*s))
        s++;
    while (k > s && blank(k[-1]))
        k--;
    if ((size_t)(k - s) != strlen(key) || strncasecmp(s, key, strlen(key)) != 0)
        return NULL;
    return eq + 1;
}

/* Looks for the key in the first section of that name. Returns the start of the key's line, or NULL,
   with *end at the end of that line less its CR. *found tells whether the section is there, and *at
   is where a new key goes: after the section's last line that is not blank, else the end of the file. */
static const char *find_key(const char *data, size_t length, const char *section, const char *key,
                            const char **end, int *found, const char **at)
{
    const char *s, *e, *c;
    int in_section = 0;

    *found = 0;
    *at = data + length;
    for (s = data; s < data + length; s = e + 1) {
        e = memchr(s, '\n', data + length - s);
        if (!e)
            e = data + length;
        for (c = s; c < e && blank(*c); c++)
            ;
        if (!*found && is_section(s, e, section)) {
            in_section = *found = 1;
        } else if (c < e && *c == '[') {
            in_section = 0;
            continue;
        } else if (in_section && key_value(s, e, key)) {
            *end = e > s && e[-1] == '\r' ? e - 1 : e;
            return s;
        }
        if (in_section && c < e)
            *at = e < data + length ? e + 1 : e;
    }
    return NULL;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *fallback,
                                      char *buffer, unsigned int size, const char *file)
{
    char *path, *data;
    size_t length, n;
    const char *line, *value, *end, *at;
    int found;

    data = read_file(file, &path, &length);
    line = find_key(data, length, section, key, &end, &found, &at);
    if (line) {
        value = key_value(line, end, key);
        while (value < end && blank(*value))
            value++;
        while (end > value && blank(end[-1]))
            end--;
    } else {
        value = fallback ? fallback : "";
        end = value + strlen(value);
    }
    n = size == 0 ? 0 : (size_t)(end - value) < size - 1 ? (size_t)(end - value) : size - 1;
    if (size > 0) {
        memcpy(buffer, value, n);
        buffer[n] = 0;
    }
    free(data);
    free(path);
    return (unsigned int)n;
}

/* Sets key=value in the section; every other line stays as it was. The file, the section and the key
   are made when missing, with the file's own line ends (CRLF for a new file). */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char *path, *data;
    const char *eol, *line, *end, *at;
    size_t length;
    int found;
    FILE *f;

    data = read_file(file, &path, &length);
    eol = strstr(data, "\r\n") || !strchr(data, '\n') ? "\r\n" : "\n";
    line = find_key(data, length, section, key, &end, &found, &at);
    f = fopen(path, "wb");
    if (f) {
        if (line) {
            fwrite(data, 1, line - data, f);
            fprintf(f, "%s=%s", key, value);
            at = end;
        } else {
            fwrite(data, 1, at - data, f);
            if (at > data && at[-1] != '\n')
                fputs(eol, f);
            if (!found)
                fprintf(f, "[%s]%s", section, eol);
            fprintf(f, "%s=%s%s", key, value, eol);
        }
        fwrite(at, 1, data + length - at, f);
        fclose(f);
    }
    free(data);
    free(path);
    return f != NULL;
}

void SHChangeNotify(int event_id, unsigned int flags, const void *item1, const void *item2)
{
    fprintf(stderr, "SHChangeNotify(0x%X, 0x%X, %p, %p)\n", event_id, flags, item1, item2);
}
