/* Stand-in for the Windows kernel32 DLL, which is not on this machine: GetPrivateProfileString
 * alone, reading INI files by the Windows rules. Sections and keys match without regard to case,
 * lines starting with ';' are comments, the value is trimmed and loses one pair of enclosing
 * quotes, and the default is taken when the file, section or key is missing. '\' and '/' both
 * separate folders; a name with no folder is read from the current folder. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s))
        s++;
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = 0;
    return s;
}

static int find_value(const char *section, const char *key, const char *file, char *value, size_t size)
{
    char path[4096], line[4096];
    int in_section = 0, found = 0;
    snprintf(path, sizeof path, "%s", file);
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    FILE *f = fopen(path, "r");
    if (!f)
        return 0;
    while (!found && fgets(line, sizeof line, f)) {
        char *l = line;
        if (strncmp(l, "\xEF\xBB\xBF", 3) == 0)
            l += 3;
        l = trim(l);
        char *end = strchr(l, ']'), *eq = strchr(l, '=');
        if (*l == '[' && end) {
            *end = 0;
            in_section = strcasecmp(trim(l + 1), section) == 0;
        } else if (in_section && *l != ';' && eq) {
            *eq = 0;
            if (strcasecmp(trim(l), key) == 0) {
                char *v = trim(eq + 1);
                size_t n = strlen(v);
                if (n >= 2 && (v[0] == '"' || v[0] == '\'') && v[n - 1] == v[0]) {
                    v[n - 1] = 0;
                    v++;
                }
                snprintf(value, size, "%s", v);
                found = 1;
            }
        }
    }
    fclose(f);
    return found;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def, char *buffer, int size,
                            const char *file)
{
    char value[4096];
    if (!find_value(section ? section : "", key ? key : "", file ? file : "", value, sizeof value)) {
        snprintf(value, sizeof value, "%s", def ? def : "");
        trim(value);
    }
    if (size <= 0)
        return 0;
    int n = (int)strlen(value);
    if (n > size - 1)
        n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = 0;
    return n;
}
