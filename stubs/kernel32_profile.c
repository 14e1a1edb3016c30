/*
 * Stand-in for kernel32's private profile (INI file) calls, for systems that have no kernel32:
 * GetPrivateProfileStringA and WritePrivateProfileStringA, as src/modIni.vb calls them.
 * src/MapEditor.vbproj builds it with gcc and src/App.config maps kernel32.dll to it for Mono.
 * Sections and keys match without regard to case; backslashes in a path are folder separators.
 * Every write goes straight to the file, so there is nothing to flush.
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct {
    char **line;
    int count;
} Profile;

static FILE *open_file(const char *file, const char *mode)
{
    char *path = strdup(file), *c;
    FILE *f;

    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    f = fopen(path, mode);
    free(path);
    return f;
}

static void insert(Profile *p, int at, char *text)
{
    p->line = realloc(p->line, (p->count + 1) * sizeof(char *));
    memmove(p->line + at + 1, p->line + at, (p->count - at) * sizeof(char *));
    p->line[at] = text;
    p->count++;
}

static void remove_lines(Profile *p, int at, int amount)
{
    int i;

    for (i = at; i < at + amount; i++)
        free(p->line[i]);
    memmove(p->line + at, p->line + at + amount, (p->count - at - amount) * sizeof(char *));
    p->count -= amount;
}

static void load(const char *file, Profile *p)
{
    FILE *f = open_file(file, "r");
    char *text = NULL;
    size_t capacity = 0;
    ssize_t length;

    p->line = NULL;
    p->count = 0;
    if (!f)
        return;
    while ((length = getline(&text, &capacity, f)) != -1) {
        while (length > 0 && (text[length - 1] == '\n' || text[length - 1] == '\r'))
            text[--length] = 0;
        insert(p, p->count, strdup(text));
    }
    free(text);
    fclose(f);
}

static int save(const char *file, Profile *p)
{
    FILE *f = open_file(file, "w");
    int i;

    if (!f)
        return 0;
    for (i = 0; i < p->count; i++)
        fprintf(f, "%s\n", p->line[i]);
    return fclose(f) == 0;
}

static void release(Profile *p)
{
    remove_lines(p, 0, p->count);
    free(p->line);
}

/* Whether text[0..length), less the blanks around it, is name, in any case. */
static int same(const char *text, size_t length, const char *name)
{
    while (length > 0 && (*text == ' ' || *text == '\t')) {
        text++;
        length--;
    }
    while (length > 0 && (text[length - 1] == ' ' || text[length - 1] == '\t'))
        length--;
    return length == strlen(name) && strncasecmp(text, name, length) == 0;
}

static int is_header(const char *line)
{
    return line[strspn(line, " \t")] == '[';
}

static int find_section(Profile *p, const char *section)
{
    int i;
    char *start, *end;

    for (i = 0; i < p->count; i++) {
        start = p->line[i] + strspn(p->line[i], " \t");
        if (*start == '[' && (end = strchr(start, ']')) && same(start + 1, end - start - 1, section))
            return i;
    }
    return -1;
}

/* The line after the last one of the section whose header is at header. */
static int section_end(Profile *p, int header)
{
    int i = header + 1;

    while (i < p->count && !is_header(p->line[i]))
        i++;
    return i;
}

static int find_key(Profile *p, int header, const char *key)
{
    int i, end = section_end(p, header);
    char *equals;

    for (i = header + 1; i < end; i++)
        if ((equals = strchr(p->line[i], '=')) && same(p->line[i], equals - p->line[i], key))
            return i;
    return -1;
}

static char *entry(const char *key, const char *value)
{
    char *text;

    return asprintf(&text, "%s=%s", key, value) < 0 ? NULL : text;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buffer, int size, const char *file)
{
    Profile p;
    const char *value = def ? def : "";
    int header, at, length;

    load(file, &p);
    if ((header = find_section(&p, section)) >= 0 && (at = find_key(&p, header, key)) >= 0) {
        value = strchr(p.line[at], '=') + 1;
        value += strspn(value, " \t");
    }
    length = strlen(value);
    if (value != def)
        while (length > 0 && (value[length - 1] == ' ' || value[length - 1] == '\t'))
            length--;
    if (length > size - 1)
        length = size - 1;
    memcpy(buffer, value, length);
    buffer[length] = 0;
    release(&p);
    return length;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    Profile p;
    int header, at, written;
    char *text;

    if (!section && !key && !value)
        return 1;
    load(file, &p);
    header = find_section(&p, section);
    if (!key) {
        if (header >= 0)
            remove_lines(&p, header, section_end(&p, header) - header);
    } else if (header < 0) {
        if (value && asprintf(&text, "[%s]", section) >= 0) {
            insert(&p, p.count, text);
            insert(&p, p.count, entry(key, value));
        }
    } else if ((at = find_key(&p, header, key)) >= 0) {
        remove_lines(&p, at, 1);
        if (value)
            insert(&p, at, entry(key, value));
    } else if (value) {
        /* A new key goes after the section's last line that is not blank. */
        at = section_end(&p, header);
        while (at > header + 1 && p.line[at - 1][strspn(p.line[at - 1], " \t")] == 0)
            at--;
        insert(&p, at, entry(key, value));
    }
    written = save(file, &p);
    release(&p);
    return written;
}
