/* Stand-in for the Windows DLLs that the program calls with Declare; built by StandIns.vbproj into
   libstandins.so and mapped by <dllmap> in WebSuite.dll.config and BQWCFAPIClass.dll.config.
   - kernel32: GetPrivateProfileStringA / WritePrivateProfileStringA read and write real INI files
     (sections and keys found without regard to case or to the blanks around their names, '\' in a
     path taken as '/').
   - the product's licence DLL (BQTimeLock2017x64): every check refuses (0 would mean passed).
   - the product's connection and new-database DLLs: every call fails (0 would mean success). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* Reads the file into memory (NULL when it can't be read); *path gets the path with '/'. */
static char *load(const char *file, char **path)
{
    char *p = strdup(file ? file : ""), *s, *d;
    FILE *f;
    long n;
    for (s = p; *s; s++)
        if (*s == '\\') *s = '/';
    *path = p;
    if (!(f = fopen(p, "rb"))) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    d = malloc(n + 1);
    d[fread(d, 1, n, f)] = 0;
    fclose(f);
    return d;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    for (e = s + strlen(s); e > s && isspace((unsigned char)e[-1]); e--);
    *e = 0;
    return s;
}

/* A copy of the name without the blanks around it, which Windows ignores; NULL stays NULL. */
static char *bare(const char *s)
{
    char *c = s ? strdup(s) : NULL, *t;
    if (c) { t = trim(c); memmove(c, t, strlen(t) + 1); }
    return c;
}

/* Takes the next line off *text. Returns 1 for "[section]" (*name), 2 for "key=value" (*name,
   *value), 0 for anything else; *line keeps the line as it stands. */
static int next_line(char **text, char **line, char **copy, char **name, char **value)
{
    char *e = strchr(*text, '\n'), *s, *q;
    *line = *text;
    if (e) { *e = 0; *text = e + 1; } else *text += strlen(*text);
    free(*copy);
    *copy = strdup(*line);
    s = trim(*copy);
    if (*s == '[' && (q = strchr(s, ']'))) { *q = 0; *name = trim(s + 1); return 1; }
    if (*s == ';' || !(q = strchr(s, '='))) return 0;
    *q = 0;
    *name = trim(s);
    *value = trim(q + 1);
    return 2;
}

/* Key is NULL: the section's key names (section NULL: the section names), each ended by a null,
   then one more null. Else the key's value, or the default when the section or key is missing.
   Returns the characters copied, without the ending null. */
int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int size, const char *file)
{
    char *path, *text = load(file, &path), *t = text, *line, *copy = NULL, *name, *value = NULL, *list = NULL, *v;
    char *a = bare(app), *k = bare(key);
    int in = 0, n = 0, len = 0, kind;
    size_t cap = 0;
    FILE *m;
    app = a; key = k;
    if (!buf || size <= 0) { free(text); free(path); free(a); free(k); return 0; }
    m = (!app || !key) ? open_memstream(&list, &cap) : NULL;
    while (t && *t) {
        kind = next_line(&t, &line, &copy, &name, &value);
        if (kind == 1) {
            in = app && !strcasecmp(name, app);
            if (!app) fwrite(name, 1, strlen(name) + 1, m);
        } else if (kind == 2 && in) {
            if (!key) fwrite(name, 1, strlen(name) + 1, m);
            else if (!strcasecmp(name, key)) { v = value; goto found; }
        }
    }
    if (m) {
        fclose(m);
        len = (int)cap;
        if (len + 1 > size) { len = size > 1 ? size - 2 : 0; buf[len + (size > 1)] = 0; }
        memcpy(buf, list, len);
        buf[len] = 0;
        n = len;
        goto done;
    }
    v = copy = (free(copy), strdup(def ? def : ""));
    for (len = strlen(v); len && v[len - 1] == ' '; ) v[--len] = 0;
found:
    len = strlen(v);
    if (len > 1 && (*v == '"' || *v == '\'') && v[len - 1] == *v) { v++; len -= 2; }
    n = len < size - 1 ? len : size - 1;
    memcpy(buf, v, n);
    buf[n] = 0;
done:
    free(list); free(copy); free(text); free(path); free(a); free(k);
    return n;
}

/* Sets key=value in the section, adding the section and the file as needed; a NULL value deletes
   the key, a NULL key the whole section. Returns nonzero on success. */
int WritePrivateProfileStringA(const char *app, const char *key, const char *val, const char *file)
{
    char *path, *text = load(file, &path), *t = text, *line, *copy = NULL, *name, *value, *out = NULL;
    char *a = bare(app), *k = bare(key);
    int in = 0, seen = 0, done = !key || !val, kind, ok = 0;
    size_t cap = 0;
    FILE *m, *f;
    app = a; key = k;
    if (!app) goto end;
    m = open_memstream(&out, &cap);
    while (t && *t) {
        kind = next_line(&t, &line, &copy, &name, &value);
        if (kind == 1) {
            if (in && !done) { fprintf(m, "%s=%s\n", key, val); done = 1; }
            in = !strcasecmp(name, app);
            seen |= in;
        } else if (kind == 2 && in && key && !strcasecmp(name, key)) {
            if (!done) fprintf(m, "%s=%s\n", name, val);
            done = 1;
            continue;
        }
        if (!in || key) fprintf(m, "%s\n", line);
    }
    if (!done) fprintf(m, seen ? "%s=%s\n" : "[%s]\n%s=%s\n", seen ? key : app, seen ? val : key, val);
    fclose(m);
    if ((f = fopen(path, "wb"))) {
        ok = fwrite(out, 1, cap, f) == cap;
        ok &= fclose(f) == 0;
    }
    free(out);
end:
    free(copy); free(text); free(path); free(a); free(k);
    return ok;
}

/* The licence DLL: nothing passes. */
int CheckTimeLockInternal(void) { return 1; }
int IsRegKeyOK(void) { return 1; }
int IsLicKeyOk(void) { return 1; }
int gf_WriteRegKey(void) { return 1; }
int RegisterEval(void) { return 1; }

/* The connection and new-database DLLs: no connection string, no new database. */
int GetDBConnectString(void) { return 1; }
int gf_CreateSQLDatabase(void) { return 1; }
int gf_CreateAccessDatabase(void) { return 1; }
