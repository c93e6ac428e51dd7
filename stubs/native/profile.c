/* Stand-in for the Windows DLL kernel32.dll (part of libkernel32.so): GetProfileStringA as
 * 004_SAMnetSrv/src/modCPND_HOT.vb declares it. Windows reads win.ini; here the win.ini-style
 * file named by the environment variable SAMNET_WIN_INI is read ("[section]" lines,
 * "key=value" lines, ';' comments, names matched without regard to case, a value in matching
 * quotes loses them). Without the file, section or key, the default is copied (trailing
 * blanks removed). As on Windows, at most nSize-1 chars and a NUL are copied, and the number of
 * chars copied comes back. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s) {
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) e--;
    *e = 0;
    return s;
}

/* Copies the value of [app] key from the file into value; 1 if found. */
static int find_value(const char *app, const char *key, char *value, size_t size) {
    const char *file = getenv("SAMNET_WIN_INI");
    char line[1024], *s, *eq;
    int in_app = 0, found = 0;
    FILE *f = file && *file ? fopen(file, "r") : NULL;
    if (!f) return 0;
    while (!found && fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            char *end = strchr(s, ']');
            if (end) *end = 0;
            in_app = strcasecmp(trim(s + 1), app) == 0;
        } else if (in_app && *s != ';' && (eq = strchr(s, '='))) {
            *eq = 0;
            if (strcasecmp(trim(s), key) == 0) {
                s = trim(eq + 1);
                size_t n = strlen(s);
                if (n >= 2 && (s[0] == '"' || s[0] == '\'') && s[n - 1] == s[0]) { s[n - 1] = 0; s++; }
                snprintf(value, size, "%s", s);
                found = 1;
            }
        }
    }
    fclose(f);
    return found;
}

int GetProfileStringA(const char *lpAppName, const char *lpKeyName, const char *lpDefault, char *lpReturnedString,
                      int nSize) {
    char value[1024];
    size_t n;
    if (nSize <= 0) return 0;
    if (!lpAppName || !lpKeyName || !find_value(lpAppName, lpKeyName, value, sizeof value)) {
        snprintf(value, sizeof value, "%s", lpDefault ? lpDefault : "");
        n = strlen(value);
        while (n > 0 && value[n - 1] == ' ') value[--n] = 0;
    }
    n = strlen(value);
    if (n > (size_t)nSize - 1) n = nSize - 1;
    memcpy(lpReturnedString, value, n);
    lpReturnedString[n] = 0;
    return (int)n;
}
