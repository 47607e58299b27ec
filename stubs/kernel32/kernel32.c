/*
 * Stand-in for the one kernel32.dll call that the programs make: GetPrivateProfileStringA,
 * which clsIniFile declares. Mono cannot reach Windows' kernel32, so each program's App.config
 * maps "kernel32.dll" to this library (libkernel32.so, built by kernel32.targets).
 *
 * It reads an INI file as Windows does: sections and keys match without regard to case, the
 * value is trimmed, lpDefault is returned when the file, section or key is absent, and the result
 * is cut to nSize - 1 characters. Lines may end in CRLF or LF. Backslashes in the file name are
 * taken as folder separators. Returns the number of characters copied.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

static unsigned copy_result(const char *value, char *out, unsigned size)
{
    size_t n = strlen(value);
    if (size == 0)
        return 0;
    if (n > size - 1)
        n = size - 1;
    memcpy(out, value, n);
    out[n] = '\0';
    return (unsigned)n;
}

unsigned GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                                  char *out, unsigned size, const char *file)
{
    char path[4096], line[4096], *p, *eq;
    int in_section = 0;
    FILE *f;

    snprintf(path, sizeof path, "%s", file ? file : "");
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';

    f = fopen(path, "r");
    if (f && app && key) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                char *close = strchr(p, ']');
                if (close)
                    *close = '\0';
                in_section = strcasecmp(trim(p + 1), app) == 0;
            } else if (in_section && (eq = strchr(p, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(p), key) == 0) {
                    fclose(f);
                    return copy_result(trim(eq + 1), out, size);
                }
            }
        }
    }
    if (f)
        fclose(f);
    return copy_result(def ? def : "", out, size);
}
