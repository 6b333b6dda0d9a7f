/* Stand-in for the host's native Rallato32.DLL (INF settings and data paths) and for the kernel32
   INI functions GetPrivateProfileString / WritePrivateProfileString, which do not exist on Linux.
   Mono maps both DLL names to this library (libRallato32.so) through Rallato.Shared.Nondb.dll.config.
   The files are plain INI text. A file name without a folder lies in the Windows folder, as on
   Windows: here $WINDIR, else the current folder. The host's INF settings are the file PELNERO.INF
   there; its data paths are the keys of its [Paths] section. Backslashes in file names count as '/'. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define INF "PELNERO.INF"

static void resolve(const char *name, char *out, size_t n)
{
    const char *dir = getenv("WINDIR");
    if (strpbrk(name, "/\\") || !dir || !*dir)
        snprintf(out, n, "%s", name);
    else
        snprintf(out, n, "%s/%s", dir, name);
    for (char *p = out; *p; p++)
        if (*p == '\\')
            *p = '/';
}

static char *trim(char *s)
{
    while (isspace((unsigned char)*s))
        s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = 0;
    return s;
}

/* line is "[name]": returns whether name is sec; else returns -1. */
static int section_is(char *s, const char *sec)
{
    if (*s != '[')
        return -1;
    char *e = strchr(s, ']');
    if (e)
        *e = 0;
    return sec && !strcasecmp(trim(s + 1), sec);
}

static int ini_get(const char *file, const char *sec, const char *key, char *out, size_t n)
{
    char path[4096], line[4096];
    int in = 0, found = 0, is;
    resolve(file, path, sizeof path);
    FILE *f = fopen(path, "r");
    if (!f)
        return 0;
    while (!found && fgets(line, sizeof line, f)) {
        char *s = trim(line), *eq;
        if ((is = section_is(s, sec)) >= 0)
            in = is;
        else if (in && (eq = strchr(s, '='))) {
            *eq = 0;
            if (!strcasecmp(trim(s), key)) {
                char *v = trim(eq + 1);
                size_t l = strlen(v);
                if (l >= 2 && (v[0] == '"' || v[0] == '\'') && v[l - 1] == v[0]) {
                    v[l - 1] = 0;
                    v++;
                }
                snprintf(out, n, "%s", v);
                found = 1;
            }
        }
    }
    fclose(f);
    return found;
}

static void append(char **buf, size_t *len, size_t *cap, const char *a, const char *b, const char *c, const char *d)
{
    char tmp[8300];
    size_t l = (size_t)snprintf(tmp, sizeof tmp, "%s%s%s%s", a, b, c, d);
    while (*len + l + 1 > *cap)
        *buf = realloc(*buf, *cap *= 2);
    memcpy(*buf + *len, tmp, l + 1);
    *len += l;
}

/* Sets key=val in sec; a NULL val removes the key, a NULL key the whole section. */
static int ini_set(const char *file, const char *sec, const char *key, const char *val)
{
    char path[4096], line[4096], copy[4096];
    size_t cap = 4096, len = 0;
    char *buf = malloc(cap);
    int in = 0, done = 0, is;
    buf[0] = 0;
    resolve(file, path, sizeof path);
    FILE *f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        size_t l = strlen(line);
        if (l && line[l - 1] != '\n')
            strcat(line, "\n");
        strcpy(copy, line);
        char *s = trim(copy), *eq;
        if ((is = section_is(s, sec)) >= 0) {
            if (in && !done && key && val) {
                append(&buf, &len, &cap, key, "=", val, "\n");
                done = 1;
            }
            in = is;
            if (in && !key)
                continue;
        } else if (in && !key)
            continue;
        else if (in && (eq = strchr(s, '='))) {
            *eq = 0;
            if (!strcasecmp(trim(s), key)) {
                if (val && !done)
                    append(&buf, &len, &cap, key, "=", val, "\n");
                done = 1;
                continue;
            }
        }
        append(&buf, &len, &cap, line, "", "", "");
    }
    if (f)
        fclose(f);
    if (!done && key && val) {
        if (!in)
            append(&buf, &len, &cap, "[", sec, "]\n", "");
        append(&buf, &len, &cap, key, "=", val, "\n");
    }
    f = fopen(path, "w");
    int ok = f && fwrite(buf, 1, len, f) == len;
    if (f)
        fclose(f);
    free(buf);
    return ok;
}

int GetPrivateProfileString(const char *sec, const char *key, const char *def, char *buf, int size, const char *file)
{
    char v[4096];
    if (!buf || size <= 0)
        return 0;
    if (!sec || !key || !ini_get(file, sec, key, v, sizeof v))
        snprintf(v, sizeof v, "%s", def ? def : "");
    snprintf(buf, (size_t)size, "%s", v);
    return (int)strlen(buf);
}

int WritePrivateProfileString(const char *sec, const char *key, const char *val, const char *file)
{
    return sec && file ? ini_set(file, sec, key, val) : 0;
}

unsigned RALLATO_GetPrivateInfString(const char *sec, const char *key, const char *def, char *buf, unsigned size)
{
    return (unsigned)GetPrivateProfileString(sec, key, def, buf, (int)size, INF);
}

unsigned RALLATO_GetPrivateInfInt(const char *sec, const char *key, int def)
{
    char v[64];
    return ini_get(INF, sec, key, v, sizeof v) ? (unsigned)strtol(v, NULL, 10) : (unsigned)def;
}

int RALLATO_WritePrivateInfString(const char *sec, const char *key, const char *val)
{
    return sec ? ini_set(INF, sec, key, val) : 0;
}

int RALLATO_InTutorMode(void)
{
    return (int)RALLATO_GetPrivateInfInt("General", "TutorMode", 0);
}

static int inf_path(const char *key, char *buf, int size)
{
    return GetPrivateProfileString("Paths", key, "", buf, size, INF);
}

int RALLATO_GetCurrentDbCommonPath(char *buf, int size) { return inf_path("DbCommon", buf, size); }
int RALLATO_GetDocPath(char *buf, int size) { return inf_path("Doc", buf, size); }
int RALLATO_GetExportPath(char *buf, int size) { return inf_path("Export", buf, size); }
int RALLATO_GetPatientPicturePath(char *buf, int size) { return inf_path("PatientPicture", buf, size); }
int RALLATO_GetDxWebUpdatePath(char *buf, int size) { return inf_path("DxWebUpdate", buf, size); }
int RALLATO_GetEClaimsPath(char *buf, int size) { return inf_path("EClaims", buf, size); }
