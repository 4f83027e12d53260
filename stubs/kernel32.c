/* Stand-in for the Windows function GetPrivateProfileString of kernel32.dll, which RunExcelMacro's
   ReadFromINI calls through Declare ... Lib "kernel32". Mono loads it from libkernel32.so beside the
   exe, which the build compiles from this file. A Windows DLL can only be stood in for by native code. */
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

/* Copies the value of key in [section] of file, else def, into buffer, cut to size - 1 characters;
   names are matched without regard to case. Returns the number of characters copied. */
int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    char line[4096];
    const char *value = def ? def : "";
    int in_section = 0, n;
    FILE *f = fopen(file, "r");

    if (f) {
        while (fgets(line, sizeof line, f)) {
            char *s = trim(line), *mark;
            if (*s == '[') {
                if ((mark = strchr(s, ']')) != NULL) {
                    *mark = '\0';
                    in_section = strcasecmp(trim(s + 1), section) == 0;
                }
            } else if (in_section && (mark = strchr(s, '=')) != NULL) {
                *mark = '\0';
                if (strcasecmp(trim(s), key) == 0) {
                    value = trim(mark + 1);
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
    memmove(buffer, value, n);
    buffer[n] = '\0';
    return n;
}
