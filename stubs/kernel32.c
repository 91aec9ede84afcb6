/* Stand-in for the INI calls of kernel32.dll (Windows' private profile files), for Mono on Linux.
   GetPrivateProfileStringA, GetPrivateProfileIntA and WritePrivateProfileStringA as Windows documents
   them: sections and keys matched without regard to case, values trimmed, the default when the file,
   section or key is missing, writes that make the file, section or key. The file name is used as it
   is given, relative to the working folder. Loaded with LD_PRELOAD by stubs/run. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAXLINES 4096

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the file into lines[]; returns their count, or -1 when it can't be read. */
static int load(const char *file, char **lines)
{
    char buf[8192];
    int n = 0;
    FILE *f = fopen(file, "r");
    if (!f) return -1;
    while (n < MAXLINES && fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        lines[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void unload(char **lines, int n)
{
    while (n > 0) free(lines[--n]);
}

/* Index of the [section] line, or -1. */
static int find_section(char **lines, int n, const char *section)
{
    char buf[8192];
    for (int i = 0; i < n; i++) {
        char *s = trim(strcpy(buf, lines[i])), *e = strchr(s, ']');
        if (*s == '[' && e) {
            *e = 0;
            if (!strcasecmp(trim(s + 1), section)) return i;
        }
    }
    return -1;
}

/* From the section line sec: the index of key's line (its value in *value), or -1; *end is the
   index after the last non-blank line of the section. */
static int find_key(char **lines, int n, int sec, const char *key, char *value, int *end)
{
    char buf[8192], want[8192];
    strcpy(want, key);
    *end = sec + 1;
    for (int i = sec + 1; i < n; i++) {
        char *s = trim(strcpy(buf, lines[i])), *eq = strchr(s, '=');
        if (*s == '[') break;
        if (*s) *end = i + 1;
        if (eq) {
            *eq = 0;
            if (!strcasecmp(trim(s), trim(want))) {
                if (value) strcpy(value, trim(eq + 1));
                return i;
            }
        }
    }
    return -1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *out, int size, const char *file)
{
    char *lines[MAXLINES], value[8192];
    const char *result = def ? def : "";
    int n = load(file, lines), sec, end, len;
    if (size <= 0) return 0;
    if (n >= 0 && section && key && (sec = find_section(lines, n, section)) >= 0
        && find_key(lines, n, sec, key, value, &end) >= 0)
        result = value;
    len = strlen(result);
    if (len > size - 1) len = size - 1;
    memcpy(out, result, len);
    out[len] = 0;
    if (n >= 0) unload(lines, n);
    return len;
}

int GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char value[8192];
    if (!GetPrivateProfileStringA(section, key, "", value, sizeof value, file)) return def;
    return (int)strtol(value, NULL, 10);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char *lines[MAXLINES], line[8192];
    int n, sec, end, at, i;
    FILE *f;
    if (!section && !key && !value) return 1;   /* flush: nothing is cached here */
    if (!section || !key || !value) return 0;
    n = load(file, lines);
    if (n < 0) n = 0;
    sec = find_section(lines, n, section);
    if (sec < 0 && n + 2 <= MAXLINES) {
        snprintf(line, sizeof line, "[%s]", section);
        lines[n] = strdup(line);
        sec = n++;
    }
    if (sec >= 0) {
        at = find_key(lines, n, sec, key, NULL, &end);
        snprintf(line, sizeof line, "%s=%s", key, value);
        if (at >= 0) {                           /* the value is replaced, the key's spelling kept */
            snprintf(line, sizeof line, "%.*s=%s", (int)strcspn(lines[at], "="), lines[at], value);
            free(lines[at]);
            lines[at] = strdup(line);
        } else if (n < MAXLINES) {               /* a new key after the section's last line */
            memmove(lines + end + 1, lines + end, (n - end) * sizeof *lines);
            lines[end] = strdup(line);
            n++;
        }
    }
    f = fopen(file, "w");
    if (f)
        for (i = 0; i < n; i++) fprintf(f, "%s\r\n", lines[i]);
    unload(lines, n);
    return f && fclose(f) == 0;
}
