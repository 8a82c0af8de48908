/*
 * Stand-in for the Win32 profile calls of kernel32 that IniFiles.IniFile imports, so that
 * ATRConfig reads and writes its INI files under Mono off Windows. Built into libkernel32.so
 * beside the assembly that loads it. As on Windows, section and key names match without
 * regard to case, names and values are trimmed, '\' in a path is a folder separator and CRLF
 * files read like LF ones.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Where a key, or else its section, stands in a file's text. */
struct spot
{
    int section_found, key_found;
    size_t section_start, section_end; /* just after its header; just after its last non-blank line */
    size_t value, value_end;
};

static char *unix_path(const char *file_name)
{
    char *path = strdup(file_name);
    for (char *c = path; *c; ++c)
        if (*c == '\\')
            *c = '/';
    return path;
}

static char *read_file(const char *file_name, size_t *length)
{
    char *path = unix_path(file_name), *text = NULL;
    FILE *f = fopen(path, "rb");
    *length = 0;
    if (f)
    {
        fseek(f, 0, SEEK_END);
        long size = ftell(f);
        fseek(f, 0, SEEK_SET);
        text = malloc(size + 1);
        *length = fread(text, 1, size, f);
        text[*length] = '\0';
        fclose(f);
    }
    free(path);
    return text;
}

static void trim(const char *text, size_t *start, size_t *end)
{
    while (*start < *end && (text[*start] == ' ' || text[*start] == '\t'))
        ++*start;
    while (*end > *start && (text[*end - 1] == ' ' || text[*end - 1] == '\t' || text[*end - 1] == '\r'))
        --*end;
}

static int same_name(const char *text, size_t start, size_t end, const char *name)
{
    size_t name_start = 0, name_end = strlen(name);
    trim(name, &name_start, &name_end);
    return end - start == name_end - name_start
        && strncasecmp(text + start, name + name_start, end - start) == 0;
}

/* A missing file has no text and a length of 0, so it holds nothing. With no key, the whole
   section is gone through. */
static struct spot locate(const char *text, size_t length, const char *section, const char *key)
{
    struct spot s = { 0 };
    int inside = 0;
    for (size_t pos = 0; pos < length;)
    {
        size_t start = pos, end = pos;
        while (end < length && text[end] != '\n')
            ++end;
        pos = end < length ? end + 1 : end;
        trim(text, &start, &end);
        if (start < end && text[start] == '[')
        {
            if (inside)
                break;
            const char *close = memchr(text + start, ']', end - start);
            if (close)
            {
                size_t name_start = start + 1, name_end = close - text;
                trim(text, &name_start, &name_end);
                inside = s.section_found = same_name(text, name_start, name_end, section);
                s.section_start = s.section_end = pos;
            }
            continue;
        }
        if (!inside || start == end)
            continue;
        s.section_end = pos;
        const char *equals = memchr(text + start, '=', end - start);
        if (!equals || text[start] == ';')
            continue;
        size_t key_end = equals - text;
        s.value = key_end + 1;
        trim(text, &start, &key_end);
        if (key && same_name(text, start, key_end, key))
        {
            s.key_found = 1;
            s.value_end = end;
            trim(text, &s.value, &s.value_end);
            break;
        }
    }
    return s;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file_name)
{
    size_t length, start = 0, end = strlen(def);
    char *text = read_file(file_name, &length);
    const char *from = def;
    struct spot s = locate(text, length, section, key);
    if (s.key_found)
    {
        from = text;
        start = s.value;
        end = s.value_end;
    }
    else
        trim(def, &start, &end);
    if (end - start > (size_t)size - 1)
        end = start + size - 1;
    memcpy(buffer, from + start, end - start);
    buffer[end - start] = '\0';
    free(text);
    return (int)(end - start);
}

int GetPrivateProfileInt(const char *section, const char *key, int def, const char *file_name)
{
    size_t length;
    char *text = read_file(file_name, &length);
    struct spot s = locate(text, length, section, key);
    int result = !s.key_found ? def : s.value < s.value_end ? (int)strtol(text + s.value, NULL, 10) : 0;
    free(text);
    return result;
}

/* Each non-blank line of the section, trimmed and ended by '\0', and one more '\0' after the
   last; what doesn't fit is cut off and size - 2 returned. */
long GetPrivateProfileSection(const char *section, char *buffer, int size, const char *file_name)
{
    size_t length, used = 0, room = (size_t)size - 2;
    char *text = read_file(file_name, &length);
    struct spot s = locate(text, length, section, NULL);
    for (size_t pos = s.section_start; s.section_found && pos < s.section_end && used < room;)
    {
        size_t start = pos, end = pos;
        while (end < s.section_end && text[end] != '\n')
            ++end;
        pos = end + 1;
        trim(text, &start, &end);
        if (start == end)
            continue;
        size_t count = end - start < room - used ? end - start : room - used;
        memcpy(buffer + used, text + start, count);
        used += count;
        buffer[used] = '\0';
        if (used < room)
            ++used;
    }
    buffer[used] = buffer[used + 1] = '\0';
    free(text);
    return (long)used;
}

long WritePrivateProfileString(const char *section, const char *key, const char *value,
                               const char *file_name)
{
    size_t length;
    char *text = read_file(file_name, &length);
    if (!text)
        text = calloc(1, 1);
    const char *newline = strchr(text, '\r') ? "\r\n" : "\n";
    struct spot s = locate(text, length, section, key);
    size_t head = s.key_found ? s.value : s.section_found ? s.section_end : length;
    size_t tail = s.key_found ? s.value_end : head;
    const char *gap = head > 0 && text[head - 1] != '\n' && !s.key_found ? newline : "";

    char *path = unix_path(file_name);
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f)
    {
        free(text);
        return 0;
    }
    fwrite(text, 1, head, f);
    fputs(gap, f);
    if (s.key_found)
        fputs(value, f);
    else if (s.section_found)
        fprintf(f, "%s=%s%s", key, value, newline);
    else
        fprintf(f, "[%s]%s%s=%s%s", section, newline, key, value, newline);
    fwrite(text + tail, 1, length - tail, f);
    int failed = fclose(f) != 0;
    free(text);
    return !failed;
}
