/* Stand-in for kernel32.dll's profile-string calls (GetPrivateProfileString(A),
   WritePrivateProfileString(A)) on Mono: reads and writes the INI file at the path as given. */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* -1 when the line is no section header, else whether it names the section. */
static int header(char *t, const char *sec)
{
    char *e = strchr(t, ']');
    if (*t != '[' || !e) return -1;
    *e = 0;
    return !strcasecmp(trim(t + 1), sec);
}

/* The key's value when the line is "key=value" for that key, else NULL. */
static char *entry(char *t, const char *key)
{
    char *eq = strchr(t, '=');
    if (!eq) return NULL;
    *eq = 0;
    return strcasecmp(trim(t), key) ? NULL : trim(eq + 1);
}

int GetPrivateProfileStringA(const char *sec, const char *key, const char *def, char *buf, int size, const char *path)
{
    char line[4096], *t, *v = NULL;
    const char *r = def ? def : "";
    int in = 0, h;
    size_t n;
    FILE *f = fopen(path, "r");
    while (f && !v && fgets(line, sizeof line, f))
        if ((h = header(t = trim(line), sec)) >= 0) in = h;
        else if (in) v = entry(t, key);
    if (v) r = v;
    if (f) fclose(f);
    if (size <= 0) return 0;
    n = strlen(r);
    if (n > (size_t)size - 1) n = size - 1;
    memcpy(buf, r, n);
    buf[n] = 0;
    return (int)n;
}

/* A null key deletes the section, a null value the key; a key and value written to a missing
   file create it with the section. */
int WritePrivateProfileStringA(const char *sec, const char *key, const char *val, const char *path)
{
    char line[4096], copy[4096], *out = NULL, *t;
    size_t len = 0;
    int in = 0, found = 0, done = !key || !val, h, ok = 1, had;
    FILE *f = fopen(path, "r"), *o = open_memstream(&out, &len);
    had = f != NULL;
    while (f && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        t = trim(strcpy(copy, line));
        if ((h = header(t, sec)) >= 0) {
            if (in && !done) done = fprintf(o, "%s=%s\n", key, val);
            in = h;
            found |= h;
            if (in && !key) continue;
        } else if (in && (!key || entry(t, key))) {
            if (key && !done) done = fprintf(o, "%s=%s\n", key, val);
            continue;
        }
        fprintf(o, "%s\n", line);
    }
    if (in && !done) done = fprintf(o, "%s=%s\n", key, val);
    if (!found && key && val)
        fprintf(o, "[%s]\n%s=%s\n", sec, key, val);
    fclose(o);
    if (f) fclose(f);
    if ((had || len) && (ok = (f = fopen(path, "w")) != NULL)) {
        fwrite(out, 1, len, f);
        fclose(f);
    }
    free(out);
    return ok;
}

int GetPrivateProfileString(const char *, const char *, const char *, char *, int, const char *)
    __attribute__((alias("GetPrivateProfileStringA")));
int WritePrivateProfileString(const char *, const char *, const char *, const char *)
    __attribute__((alias("WritePrivateProfileStringA")));
