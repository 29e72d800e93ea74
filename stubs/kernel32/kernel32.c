/*
 * Stand-in for the two Windows kernel32.dll profile functions that RequestFlow declares to read
 * Ixletec.INI: GetPrivateProfileStringA and GetPrivateProfileSection. Built with gcc into
 * libkernel32.so; LanviLix.dll.config maps kernel32.dll to it under Mono.
 * Windows rules kept: section and key names match without regard to case, values are trimmed,
 * the default comes back when the file, section or key is missing, at most nSize-1 characters
 * and a NUL are written, and both '\' and '/' separate folders in the file name.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static FILE *open_profile(const char *name)
{
    char path[4096];
    size_t i;
    if (name == NULL) return NULL;
    for (i = 0; name[i] != '\0' && i < sizeof path - 1; i++)
        path[i] = name[i] == '\\' ? '/' : name[i];
    path[i] = '\0';
    return fopen(path, "r");
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *end = '\0';
    return s;
}

/* Reads the next line; returns 1 for a "[section]" line (name in *text), 2 for a key=value line
 * (key in *text, value in *value), 3 for anything else, 0 at the end of the file. */
static int next_line(FILE *f, char *line, int size, char **text, char **value)
{
    char *s, *eq;
    if (fgets(line, size, f) == NULL) return 0;
    s = trim(line);
    if (*s == '[') {
        char *close = strchr(s, ']');
        if (close != NULL) *close = '\0';
        *text = trim(s + 1);
        return 1;
    }
    if (*s == ';' || (eq = strchr(s, '=')) == NULL) return 3;
    *eq = '\0';
    *text = trim(s);
    *value = trim(eq + 1);
    return 2;
}

static unsigned copy_out(char *out, unsigned size, const char *value)
{
    size_t n = strlen(value);
    if (size == 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = '\0';
    return (unsigned)n;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                  char *out, unsigned size, const char *file)
{
    char line[4096], *text, *value;
    int kind, in_section = 0;
    FILE *f = open_profile(file);
    if (f != NULL && app != NULL && key != NULL) {
        while ((kind = next_line(f, line, sizeof line, &text, &value)) != 0) {
            if (kind == 1) in_section = strcasecmp(text, app) == 0;
            else if (kind == 2 && in_section && strcasecmp(text, key) == 0) {
                unsigned n = copy_out(out, size, value);
                fclose(f);
                return n;
            }
        }
    }
    if (f != NULL) fclose(f);
    if (def == NULL) def = "";
    {
        char buffer[4096];
        snprintf(buffer, sizeof buffer, "%s", def);
        return copy_out(out, size, trim(buffer));
    }
}

unsigned GetPrivateProfileSection(const char *app, char *out, unsigned size, const char *file)
{
    char line[4096], *text, *value;
    int kind, in_section = 0;
    unsigned used = 0;
    FILE *f = open_profile(file);
    if (size < 2) return 0;
    out[0] = out[1] = '\0';
    if (f == NULL || app == NULL) {
        if (f != NULL) fclose(f);
        return 0;
    }
    while ((kind = next_line(f, line, sizeof line, &text, &value)) != 0) {
        if (kind == 1) in_section = strcasecmp(text, app) == 0;
        else if (kind == 2 && in_section) {
            size_t need = strlen(text) + 1 + strlen(value) + 1;
            if (used + need + 1 > size) { /* too small: truncated as Windows does */
                out[size - 2] = out[size - 1] = '\0';
                fclose(f);
                return size - 2;
            }
            used += (unsigned)sprintf(out + used, "%s=%s", text, value) + 1;
        }
    }
    fclose(f);
    out[used] = '\0';
    return used;
}
