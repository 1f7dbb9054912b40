/* Stand-in for the two INI functions of the Windows kernel32.dll that drarotixModGen declares
   (GetPrivateProfileStringA, WritePrivateProfileStringA), built as libkernel32.so so Mono finds it
   next to the exe. Paths may use backslashes; section and key names match in any case. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAXLINE 4096

static void unix_path(const char *in, char *out, size_t n)
{
    size_t i;
    for (i = 0; in[i] && i < n - 1; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s))
        s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = 0;
    return s;
}

/* Section name of a "[name]" line, or NULL when the line is no section header. */
static char *section_of(char *line)
{
    char *s = trim(line), *e;
    if (*s != '[' || !(e = strchr(s, ']')))
        return NULL;
    *e = 0;
    return trim(s + 1);
}

/* Splits a "key=value" line; NULL when the line holds no '='. */
static char *key_of(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq)
        return NULL;
    *eq = 0;
    *value = trim(eq + 1);
    return trim(line);
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int size,
                             const char *file)
{
    char path[MAXLINE], line[MAXLINE], *name, *value, *found = NULL, result[MAXLINE];
    int in_section = 0, n;
    FILE *f;

    if (size <= 0)
        return 0;
    unix_path(file ? file : "", path, sizeof path);
    if (app && key && (f = fopen(path, "r"))) {
        while (!found && fgets(line, sizeof line, f)) {
            line[strcspn(line, "\r\n")] = 0;
            if ((name = section_of(line)))
                in_section = strcasecmp(name, app) == 0;
            else if (in_section && (name = key_of(line, &value)) && strcasecmp(name, key) == 0)
                found = strcpy(result, value);
        }
        fclose(f);
    }
    if (!found)
        found = strcpy(result, def ? def : "");
    n = (int)strlen(found);
    if (n > size - 1)
        n = size - 1;
    memcpy(buf, found, n);
    buf[n] = 0;
    return n;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    char path[MAXLINE], line[MAXLINE], copy[MAXLINE], *name, *value, *text = NULL;
    size_t len = 0;
    int in_section = 0, section_seen = 0, done = 0;
    FILE *f;

    if (!app || !key || !file)
        return 0;
    unix_path(file, path, sizeof path);
    if ((f = fopen(path, "r"))) {
        fseek(f, 0, SEEK_END);
        len = (size_t)ftell(f);
        rewind(f);
        text = calloc(len + 1, 1);
        len = fread(text, 1, len, f);
        fclose(f);
    }
    if (!(f = fopen(path, "w"))) {
        free(text);
        return 0;
    }
    for (char *p = text; p && *p;) {
        char *next = p + strcspn(p, "\n");
        size_t n = (size_t)(next - p);
        if (n >= sizeof line)
            n = sizeof line - 1;
        memcpy(line, p, n);
        line[n] = 0;
        p = *next ? next + 1 : next;
        line[strcspn(line, "\r")] = 0;
        strcpy(copy, line);
        if ((name = section_of(copy))) {
            if (in_section && !done) {
                fprintf(f, "%s=%s\r\n", key, str ? str : "");
                done = 1;
            }
            in_section = strcasecmp(name, app) == 0;
            section_seen |= in_section;
        } else if (in_section && !done && (name = key_of(copy, &value)) && strcasecmp(name, key) == 0) {
            fprintf(f, "%s=%s\r\n", key, str ? str : "");
            done = 1;
            continue;
        }
        fprintf(f, "%s\r\n", line);
    }
    if (!done) {
        if (!section_seen)
            fprintf(f, "[%s]\r\n", app);
        fprintf(f, "%s=%s\r\n", key, str ? str : "");
    }
    fclose(f);
    free(text);
    return 1;
}
