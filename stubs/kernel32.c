/* Stand-in for Windows' kernel32.dll: the one member that KHData calls,
 * GetPrivateProfileStringA, reading an INI file for real. Built to libkernel32.so. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

/* Cuts leading and trailing white space off s in place and returns its new start. */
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

/* Copies the value of key in [section] of file into buffer, or def when the file, the
 * section or the key is missing; at most size - 1 characters and a NUL. Section and key
 * match without regard to case, '\' in the path is taken as '/'. Returns the count copied. */
int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char path[4096], line[4096], value[4096], *s, *eq;
    int in_section = 0, n;
    FILE *f;

    snprintf(value, sizeof value, "%s", def ? def : "");
    snprintf(path, sizeof path, "%s", file);
    for (s = path; *s; s++)
        if (*s == '\\')
            *s = '/';
    f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            s = trim(line);
            if (*s == '[') {
                eq = strchr(s, ']');
                if (eq)
                    *eq = '\0';
                in_section = strcasecmp(trim(s + 1), section) == 0;
            } else if (in_section && (eq = strchr(s, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(s), key) == 0) {
                    snprintf(value, sizeof value, "%s", trim(eq + 1));
                    break;
                }
            }
        }
        fclose(f);
    }
    if (size <= 0)
        return 0;
    n = (int)strlen(value);
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    return n;
}
