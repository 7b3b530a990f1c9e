/*
 * Stand-in for the ini-file functions of Windows' kernel32 that IniClass declares
 * (GetPrivateProfileStringA, WritePrivateProfileStringA, GetPrivateProfileSectionA,
 * WritePrivateProfileSectionA). Built to libkernel32.so beside Helper.exe, where Mono finds
 * it; it reads and writes real ini files. Paths may arrive with backslashes.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct {
    char **line;
    int count;
} Ini;

static char *copy_path(const char *file)
{
    char *path = strdup(file), *p;
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    return path;
}

static void add_line(Ini *ini, int at, const char *text)
{
    ini->line = realloc(ini->line, sizeof(char *) * (ini->count + 1));
    memmove(ini->line + at + 1, ini->line + at, sizeof(char *) * (ini->count - at));
    ini->line[at] = strdup(text);
    ini->count++;
}

/* Appends a "[name]" line; its index. */
static int add_section(Ini *ini, const char *name)
{
    char *header = malloc(strlen(name) + 3);
    sprintf(header, "[%s]", name);
    add_line(ini, ini->count, header);
    free(header);
    return ini->count - 1;
}

static void remove_lines(Ini *ini, int from, int to)
{
    int i;
    for (i = from; i < to; i++)
        free(ini->line[i]);
    memmove(ini->line + from, ini->line + to, sizeof(char *) * (ini->count - to));
    ini->count -= to - from;
}

static void load(Ini *ini, const char *file)
{
    char *path = copy_path(file), buf[4096];
    FILE *f = fopen(path, "r");
    ini->line = NULL;
    ini->count = 0;
    free(path);
    if (!f)
        return;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        add_line(ini, ini->count, buf);
    }
    fclose(f);
}

static int save(Ini *ini, const char *file)
{
    char *path = copy_path(file);
    FILE *f = fopen(path, "w");
    int i;
    free(path);
    if (!f)
        return 0;
    for (i = 0; i < ini->count; i++)
        fprintf(f, "%s\r\n", ini->line[i]);
    return fclose(f) == 0;
}

static void release(Ini *ini)
{
    remove_lines(ini, 0, ini->count);
    free(ini->line);
}

static const char *skip_space(const char *s)
{
    while (isspace((unsigned char)*s))
        s++;
    return s;
}

/* The name of a "[name]" line (its length in *len), or NULL. */
static const char *section_name(const char *line, int *len)
{
    const char *s = skip_space(line), *end;
    if (*s != '[' || !(end = strchr(s, ']')))
        return NULL;
    *len = (int)(end - s - 1);
    return s + 1;
}

static int is_section(const char *line, const char *name)
{
    int len;
    const char *s = section_name(line, &len);
    return s && (int)strlen(name) == len && strncasecmp(s, name, len) == 0;
}

/* The index of the "[name]" line, or -1; *end is where the section's lines stop. */
static int find_section(Ini *ini, const char *name, int *end)
{
    int i, len, at = -1;
    for (i = 0; i < ini->count; i++) {
        if (at >= 0 && section_name(ini->line[i], &len))
            break;
        if (at < 0 && is_section(ini->line[i], name))
            at = i;
    }
    *end = i;
    return at;
}

/* The length of the key of a "key=value" line (spaces trimmed), 0 for other lines. */
static int key_length(const char *line)
{
    const char *s = skip_space(line), *eq = strchr(s, '=');
    int len;
    if (!eq || *s == ';' || *s == '[')
        return 0;
    len = (int)(eq - s);
    while (len > 0 && isspace((unsigned char)s[len - 1]))
        len--;
    return len;
}

static int find_key(Ini *ini, int from, int to, const char *key)
{
    int i;
    for (i = from; i < to; i++) {
        const char *s = skip_space(ini->line[i]);
        int len = key_length(s);
        if (len > 0 && (int)strlen(key) == len && strncasecmp(s, key, len) == 0)
            return i;
    }
    return -1;
}

/* Appends text and a null to a double-null list; 0 once the buffer is full. */
static int add_item(char *buf, int size, int *pos, const char *text, int len)
{
    if (*pos + len + 2 > size) {
        int room = size - 2 - *pos;
        if (room > 0)
            memcpy(buf + *pos, text, room);
        if (size >= 2) {
            buf[size - 2] = 0;
            buf[size - 1] = 0;
        }
        *pos = size < 2 ? 0 : size - 2;
        return 0;
    }
    memcpy(buf + *pos, text, len);
    *pos += len;
    buf[(*pos)++] = 0;
    buf[*pos] = 0;
    return 1;
}

static int list_end(char *buf, int size, int pos)
{
    if (size > 0)
        buf[pos < size ? pos : size - 1] = 0;
    return pos;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int size, const char *file)
{
    Ini ini;
    int i, at, end, len, pos = 0;
    const char *value = def ? def : "";
    if (size <= 0)
        return 0;
    load(&ini, file);
    if (!app) {
        for (i = 0; i < ini.count; i++) {
            const char *name = section_name(ini.line[i], &len);
            if (name && !add_item(buf, size, &pos, name, len))
                break;
        }
        release(&ini);
        return list_end(buf, size, pos);
    }
    at = find_section(&ini, app, &end);
    if (!key) {
        for (i = at + 1; at >= 0 && i < end; i++) {
            const char *s = skip_space(ini.line[i]);
            if ((len = key_length(s)) > 0 && !add_item(buf, size, &pos, s, len))
                break;
        }
        release(&ini);
        return list_end(buf, size, pos);
    }
    i = at >= 0 ? find_key(&ini, at + 1, end, key) : -1;
    if (i >= 0)
        value = skip_space(strchr(ini.line[i], '=') + 1);
    len = (int)strlen(value);
    while (len > 0 && isspace((unsigned char)value[len - 1]))
        len--;
    if (len > size - 1)
        len = size - 1;
    memcpy(buf, value, len);
    buf[len] = 0;
    release(&ini);
    return len;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    Ini ini;
    int at, end, i, ok;
    char *line;
    if (!app)
        return 0;
    load(&ini, file);
    at = find_section(&ini, app, &end);
    if (!key) {
        if (at >= 0)
            remove_lines(&ini, at, end);
    } else {
        i = at >= 0 ? find_key(&ini, at + 1, end, key) : -1;
        if (!value) {
            if (i >= 0)
                remove_lines(&ini, i, i + 1);
        } else {
            line = malloc(strlen(key) + strlen(value) + 2);
            sprintf(line, "%s=%s", key, value);
            if (i >= 0) {
                /* the key keeps the spelling it has in the file */
                memcpy(line, skip_space(ini.line[i]), strlen(key));
                free(ini.line[i]);
                ini.line[i] = line;
                line = NULL;
            } else if (at < 0) {
                add_section(&ini, app);
                add_line(&ini, ini.count, line);
            } else {
                while (end > at + 1 && *skip_space(ini.line[end - 1]) == 0)
                    end--;
                add_line(&ini, end, line);
            }
            free(line);
        }
    }
    ok = save(&ini, file);
    release(&ini);
    return ok;
}

int GetPrivateProfileSectionA(const char *app, char *buf, int size, const char *file)
{
    Ini ini;
    int i, at, end, pos = 0;
    if (size <= 0)
        return 0;
    load(&ini, file);
    at = find_section(&ini, app, &end);
    for (i = at + 1; at >= 0 && i < end; i++) {
        const char *s = skip_space(ini.line[i]);
        if (key_length(s) > 0 && !add_item(buf, size, &pos, s, (int)strlen(s)))
            break;
    }
    release(&ini);
    return list_end(buf, size, pos);
}

int WritePrivateProfileSectionA(const char *app, const char *data, const char *file)
{
    Ini ini;
    int at, end, ok;
    const char *s;
    if (!app)
        return 0;
    load(&ini, file);
    at = find_section(&ini, app, &end);
    if (at >= 0) {
        remove_lines(&ini, at + 1, end);
    } else {
        at = add_section(&ini, app);
    }
    for (s = data; s && *s; s += strlen(s) + 1)
        add_line(&ini, ++at, s);
    ok = save(&ini, file);
    release(&ini);
    return ok;
}
