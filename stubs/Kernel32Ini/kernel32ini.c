/*
 * Stands in for the INI functions of Windows' kernel32.dll that the exam client declares
 * (GetPrivateProfileStringA in encryption.vb, and WritePrivateProfileStringA in
 * dortato/FileSystem.vb), for Mono on Linux: testxml.dll.config maps "kernel32" to this library.
 * Sections and keys match without regard to case, values are trimmed and lose one pair of
 * surrounding quotes, lines starting with ';' are comments. Both the section and the key name
 * must be given. A path that does not open as given is tried again with '\' turned into '/'.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static FILE *open_ini(const char *path, const char *mode)
{
    FILE *f = fopen(path, mode);
    if (f == NULL && strchr(path, '\\') != NULL) {
        char *p = strdup(path), *c;
        for (c = p; *c; c++)
            if (*c == '\\') *c = '/';
        f = fopen(p, mode);
        free(p);
    }
    return f;
}

/* Trims s in place and returns its first non-blank character. */
static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

/* If line is "[name]", returns name (trimmed), else NULL. */
static char *section_of(char *line)
{
    char *e;
    if (*line != '[' || (e = strchr(line, ']')) == NULL) return NULL;
    *e = '\0';
    return trim(line + 1);
}

static unsigned copy_out(const char *value, char *out, unsigned size)
{
    size_t n = strlen(value);
    if (size == 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = '\0';
    return (unsigned)n;
}

unsigned GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                  char *out, unsigned size, const char *path)
{
    char line[4096], found[4096];
    int in_section = 0, have = 0;
    FILE *f = (section && key && path) ? open_ini(path, "r") : NULL;
    if (f != NULL) {
        while (!have && fgets(line, sizeof line, f)) {
            char *s = trim(line), *name, *eq;
            if (*s == ';' || *s == '\0') continue;
            if ((name = section_of(s)) != NULL) {
                in_section = strcasecmp(name, section) == 0;
                continue;
            }
            if (!in_section || (eq = strchr(s, '=')) == NULL) continue;
            *eq = '\0';
            if (strcasecmp(trim(s), key) != 0) continue;
            s = trim(eq + 1);
            size_t n = strlen(s);
            if (n >= 2 && (s[0] == '"' || s[0] == '\'') && s[n - 1] == s[0]) {
                s[n - 1] = '\0';
                s++;
            }
            strcpy(found, s);
            have = 1;
        }
        fclose(f);
    }
    if (have) return copy_out(found, out, size);
    strncpy(found, def ? def : "", sizeof found - 1);
    found[sizeof found - 1] = '\0';
    {
        size_t n = strlen(found);
        while (n > 0 && found[n - 1] == ' ') found[--n] = '\0';
    }
    return copy_out(found, out, size);
}

/* The lines of the file at path, each with its '\n'; *count gets their number. */
static char **read_lines(const char *path, int *count)
{
    char line[4096], **lines = NULL;
    FILE *f = open_ini(path, "r");
    *count = 0;
    if (f == NULL) return NULL;
    while (fgets(line, sizeof line, f)) {
        size_t n = strlen(line);
        lines = realloc(lines, (*count + 1) * sizeof *lines);
        lines[*count] = malloc(n + 2);
        strcpy(lines[*count], line);
        if (n == 0 || line[n - 1] != '\n') strcat(lines[*count], "\n");
        (*count)++;
    }
    fclose(f);
    return lines;
}

/* Whether line is a section header; if so, whether it names section. */
static int is_header(const char *line, const char *section, int *named)
{
    char copy[4096], *name;
    strcpy(copy, line);
    name = section_of(trim(copy));
    *named = name != NULL && strcasecmp(name, section) == 0;
    return name != NULL;
}

/* Whether line is key=... */
static int is_key(const char *line, const char *key)
{
    char copy[4096], *s, *eq;
    strcpy(copy, line);
    s = trim(copy);
    if (*s == ';' || (eq = strchr(s, '=')) == NULL) return 0;
    *eq = '\0';
    return strcasecmp(trim(s), key) == 0;
}

/*
 * Sets key=value in section, adding the section (at the end of the file) or the key (at the end
 * of its section) where missing. A NULL value removes the key, a NULL key the whole section.
 * Returns 1 on success, 0 when the file cannot be written.
 */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *path)
{
    int count, i, start = -1, end, named, found = -1;
    char **lines;
    FILE *f;
    if (section == NULL || path == NULL) return 0;
    lines = read_lines(path, &count);
    for (i = 0; i < count && start < 0; i++)
        if (is_header(lines[i], section, &named) && named) start = i;
    end = count;
    for (i = start + 1; start >= 0 && i < count; i++)
        if (is_header(lines[i], section, &named)) { end = i; break; }
    for (i = start + 1; start >= 0 && key != NULL && i < end && found < 0; i++)
        if (is_key(lines[i], key)) found = i;
    if ((f = open_ini(path, "w")) == NULL) {
        for (i = 0; i < count; i++) free(lines[i]);
        free(lines);
        return 0;
    }
    for (i = 0; i < count; i++) {
        int drop = (key == NULL && start >= 0 && i >= start && i < end) || i == found;
        if (i == found && key != NULL && value != NULL) fprintf(f, "%s=%s\n", key, value);
        if (i == end && start >= 0 && found < 0 && key != NULL && value != NULL)
            fprintf(f, "%s=%s\n", key, value);
        if (!drop) fputs(lines[i], f);
        free(lines[i]);
    }
    free(lines);
    if (key != NULL && value != NULL && found < 0 && (start < 0 || end == count)) {
        if (start < 0) fprintf(f, "[%s]\n", section);
        fprintf(f, "%s=%s\n", key, value);
    }
    fclose(f);
    return 1;
}
