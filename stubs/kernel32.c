/* Stand-in for the two profile (INI file) calls of Windows' kernel32 that SolsaTo.dll makes:
 * GetPrivateProfileStringA and WritePrivateProfileStringA. SolsaTo.dll.config maps "kernel32"
 * to this library. Sections and keys match without regard to case; `\` in a path is `/`. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *file)
{
    char *p = strdup(file), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

/* Is the line "[section]"? */
static int is_section(const char *line, const char *section)
{
    size_t n = strlen(section);
    line += strspn(line, " \t");
    return line[0] == '[' && strncasecmp(line + 1, section, n) == 0 && line[n + 1] == ']';
}

/* The value of the line when it is "key=value", else NULL. */
static char *key_value(char *line, const char *key)
{
    char *eq = strchr(line, '=');
    if (!eq) return NULL;
    *eq = '\0';
    int match = strcasecmp(trim(line), key) == 0;
    *eq = '=';
    return match ? trim(eq + 1) : NULL;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char line[1024], *path = unix_path(file), *value;
    const char *result = def ? def : "";
    int in_section = 0;
    FILE *f = fopen(path, "r");
    free(path);
    while (f && fgets(line, sizeof line, f)) {
        if (strchr(trim(line), '[') == line) in_section = is_section(line, section);
        else if (in_section && (value = key_value(line, key))) { result = value; break; }
    }
    if (size > 0) snprintf(buf, size, "%s", result);
    if (f) fclose(f);
    return size > 0 ? (int)strlen(buf) : 0;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char line[1024], *path = unix_path(file), *out = NULL;
    size_t out_len = 0;
    int in_section = 0, written = 0;
    FILE *f = fopen(path, "r"), *o = open_memstream(&out, &out_len);
    while (f && fgets(line, sizeof line, f)) {
        char copy[1024];
        strcpy(copy, line);
        if (strchr(trim(copy), '[') == copy) {
            if (in_section && !written) written = fprintf(o, "%s=%s\n", key, value);
            in_section = is_section(copy, section);
        } else if (in_section && !written && key_value(copy, key)) {
            written = fprintf(o, "%s=%s\n", key, value);
            continue;
        }
        fputs(line, o);
    }
    if (f) fclose(f);
    if (!written) {
        if (!in_section) fprintf(o, "[%s]\n", section);
        fprintf(o, "%s=%s\n", key, value);
    }
    fclose(o);
    f = fopen(path, "w");
    free(path);
    if (f) { fwrite(out, 1, out_len, f); fclose(f); }
    free(out);
    return f != NULL;
}
