/* Stand-in for the two INI functions of Windows' kernel32.dll that Engine calls,
   GetPrivateProfileStringA and WritePrivateProfileStringA, built as libkernel32.so for Mono on Linux
   (Engine.dll.config maps kernel32.dll to it). Sections and keys match ignoring case, blanks around
   keys and values are trimmed, and file names may come with backslashes. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* The file's name with slashes, and its whole text ("" where it can't be read); both to be freed. */
static char *read_file(const char *file, char **path, size_t *length) {
    char *text = NULL;
    *path = strdup(file);
    for (char *c = *path; *c; c++) if (*c == '\\') *c = '/';
    *length = 0;
    FILE *f = fopen(*path, "rb");
    if (f) {
        fseek(f, 0, SEEK_END);
        long size = ftell(f);
        fseek(f, 0, SEEK_SET);
        text = malloc(size > 0 ? size + 1 : 1);
        *length = size > 0 ? fread(text, 1, size, f) : 0;
        fclose(f);
    } else text = malloc(1);
    text[*length] = 0;
    return text;
}

/* The part [start, end) of a line without the blanks around it. */
static void trim(const char **start, const char **end) {
    while (*start < *end && isspace((unsigned char)**start)) (*start)++;
    while (*end > *start && isspace((unsigned char)(*end)[-1])) (*end)--;
}

static int same(const char *start, const char *end, const char *name) {
    return strlen(name) == (size_t)(end - start) && strncasecmp(start, name, end - start) == 0;
}

/* Walks the lines of text. Sets *section_found, and for the key's line in the section its value's
   bounds and the line's bounds; *insert is where a new key goes: after the section's last line
   that is not blank. Returns 1 where the key was found. */
static int find(const char *text, const char *section, const char *key, int *section_found,
                const char **line_start, const char **line_end, const char **value_start,
                const char **value_end, const char **insert) {
    int in_section = 0;
    *section_found = 0;
    for (const char *line = text; *line; ) {
        const char *end = strchr(line, '\n'), *next = end ? end + 1 : line + strlen(line);
        if (!end) end = next;
        const char *start = line, *stop = end;
        trim(&start, &stop);
        if (start < stop && *start == '[') {
            if (*section_found && in_section) return 0;
            const char *close = memchr(start, ']', stop - start), *name = start + 1;
            if (close) { trim(&name, &close); in_section = same(name, close, section); }
            else in_section = 0;
            if (in_section) { *section_found = 1; *insert = next; }
        } else if (in_section && start < stop) {
            *insert = next;
            const char *equals = memchr(start, '=', stop - start);
            if (equals) {
                const char *name_end = equals;
                trim(&start, &name_end);
                if (same(start, name_end, key)) {
                    *line_start = line; *line_end = end > line && end[-1] == '\r' ? end - 1 : end;
                    *value_start = equals + 1; *value_end = stop;
                    trim(value_start, value_end);
                    return 1;
                }
            }
        }
        line = next;
    }
    return 0;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *default_value,
                             char *returned, int size, const char *file) {
    char *path;
    size_t length;
    char *text = read_file(file, &path, &length);
    int section_found;
    const char *line_start, *line_end, *start, *end, *insert;
    if (!find(text, section, key, &section_found, &line_start, &line_end, &start, &end, &insert)) {
        start = default_value ? default_value : "";
        end = start + strlen(start);
    }
    int copied = 0;
    if (size > 0) {
        copied = end - start < size - 1 ? (int)(end - start) : size - 1;
        memcpy(returned, start, copied);
        returned[copied] = 0;
    }
    free(text);
    free(path);
    return copied;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file) {
    char *path;
    size_t length;
    char *text = read_file(file, &path, &length);
    int section_found;
    const char *line_start, *line_end, *start, *end, *insert;
    const char *cut_from = text + length, *cut_to = text + length;
    const char *before = length > 0 && text[length - 1] != '\n' ? "\r\n" : "";
    int replace = find(text, section, key, &section_found, &line_start, &line_end, &start, &end, &insert);
    if (replace) {
        cut_from = line_start; cut_to = line_end; before = "";
    } else if (section_found) {
        cut_from = cut_to = insert;
        before = insert > text && insert[-1] != '\n' ? "\r\n" : "";
    }
    FILE *f = fopen(path, "wb");
    if (f) {
        fwrite(text, 1, cut_from - text, f);
        fputs(before, f);
        if (!section_found) fprintf(f, "[%s]\r\n", section);
        fprintf(f, replace ? "%s=%s" : "%s=%s\r\n", key, value ? value : "");
        fwrite(cut_to, 1, text + length - cut_to, f);
    }
    int written = f && fclose(f) == 0;
    free(text);
    free(path);
    return written;
}
