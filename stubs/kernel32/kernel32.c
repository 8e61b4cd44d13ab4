/*
 * Stand-in for the few Windows kernel32 functions that this project's Visual Basic code declares,
 * for Mono on Linux: INI files (GetPrivateProfileString, GetPrivateProfileStringW,
 * WritePrivateProfileString), libraries (LoadLibrary, GetProcAddress, FreeLibrary) and processes
 * (CreateProcessA, WaitForSingleObject, GetExitCodeProcess, CloseHandle). It is not Windows:
 * handles of processes are their ids, and a backslash in a path is a separator.
 * Built as libkernel32.so; Mono finds it as "kernel32" on the library path and, preloaded, as
 * "kernel32.dll".
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

extern char **environ;

/* A copy of s with every backslash turned into a slash. */
static char *unix_path(const char *s)
{
    char *p = strdup(s ? s : "");
    for (char *c = p; p && *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *read_file(const char *name, size_t *len)
{
    char *path = unix_path(name);
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return NULL;
    size_t cap = 4096, n = 0, r;
    char *buf = malloc(cap + 1);
    while ((r = fread(buf + n, 1, cap - n, f)) > 0) {
        n += r;
        if (n == cap) buf = realloc(buf, (cap *= 2) + 1);
    }
    fclose(f);
    buf[n] = 0;
    *len = n;
    return buf;
}

/* Start and end of s[0..n) without surrounding blanks. */
static void trim(const char **s, const char **e)
{
    while (*s < *e && (**s == ' ' || **s == '\t' || **s == '\r')) (*s)++;
    while (*e > *s && ((*e)[-1] == ' ' || (*e)[-1] == '\t' || (*e)[-1] == '\r')) (*e)--;
}

static int same(const char *s, const char *e, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(e - s) == n && strncasecmp(s, name, n) == 0;
}

/*
 * Finds key in section of the text. Returns 1 and the trimmed value, or 0. Always gives where the
 * section's last non-blank line ends (section_end, -1 when there is no such section) and the
 * bounds of the key's line (line_start, line_end).
 */
static int ini_find(const char *text, size_t len, const char *section, const char *key,
                    const char **value, const char **value_end, long *section_end,
                    long *line_start, long *line_end)
{
    int in_section = 0;
    *section_end = -1;
    for (const char *line = text; line < text + len;) {
        const char *eol = memchr(line, '\n', text + len - line);
        const char *next = eol ? eol + 1 : text + len;
        const char *s = line, *e = eol ? eol : text + len;
        trim(&s, &e);
        if (s < e && *s == '[') {
            const char *ns = s + 1, *ne = memchr(ns, ']', e - ns);
            if (ne) {
                trim(&ns, &ne);
                in_section = same(ns, ne, section);
                if (in_section) *section_end = next - text;
            }
        } else if (in_section && s < e) {
            *section_end = next - text;
            const char *eq = memchr(s, '=', e - s);
            if (eq && *s != ';') {
                const char *ks = s, *ke = eq, *vs = eq + 1, *ve = e;
                trim(&ks, &ke);
                trim(&vs, &ve);
                if (same(ks, ke, key)) {
                    *value = vs;
                    *value_end = ve;
                    *line_start = line - text;
                    *line_end = next - text;
                    return 1;
                }
            }
        }
        line = next;
    }
    return 0;
}

/* The value, or the default, as a new UTF-8 string. */
static char *ini_get(const char *section, const char *key, const char *def, const char *file)
{
    size_t len;
    char *text = read_file(file, &len);
    const char *v, *ve;
    long se, ls, le;
    char *out;
    if (text && section && key && ini_find(text, len, section, key, &v, &ve, &se, &ls, &le)) {
        out = strndup(v, ve - v);
    } else {
        const char *d = def ? def : "", *de = d + strlen(d);
        trim(&d, &de);
        out = strndup(d, de - d);
    }
    free(text);
    return out;
}

/* Declare Auto: UTF-8 strings; the result is counted in characters. */
int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    if (size <= 0) return 0;
    char *value = ini_get(section, key, def, file);
    int bytes = 0, chars = 0;
    for (const unsigned char *c = (const unsigned char *)value; *c;) {
        int n = *c < 0x80 ? 1 : *c >= 0xF0 ? 4 : *c >= 0xE0 ? 3 : *c >= 0xC0 ? 2 : 1;
        if (chars + 1 > size - 1 || bytes + n > size - 1) break;
        bytes += n;
        chars++;
        c += n;
    }
    memcpy(buffer, value, bytes);
    buffer[bytes] = 0;
    free(value);
    return chars;
}

/*
 * Declare Unicode, a 64-bit result. Mono hands the ByVal Strings over as UTF-8 (Visual Basic passes
 * them as VBByRefStr) and the StringBuilder as a UTF-16 buffer.
 */
int64_t GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                                 uint16_t *buffer, int size, const char *file)
{
    if (size <= 0) return 0;
    char *value = ini_get(section, key, def, file);
    int n = 0;
    for (const unsigned char *c = (const unsigned char *)value; *c && n < size - 1; n++) {
        unsigned u = *c++;
        if (u >= 0xE0 && c[0] && c[1]) { u = (u & 0x0F) << 12 | (c[0] & 0x3F) << 6 | (c[1] & 0x3F); c += 2; }
        else if (u >= 0xC0 && c[0]) { u = (u & 0x1F) << 6 | (c[0] & 0x3F); c += 1; }
        buffer[n] = u;
    }
    buffer[n] = 0;
    free(value);
    return n;
}

/* Declare Auto: replaces the key's value, or adds the key and its section; nonzero on success. */
int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    if (!section || !key || !value) return 0;
    size_t len = 0;
    char *text = read_file(file, &len);
    if (!text) text = calloc(1, 1);
    const char *v, *ve;
    long se, ls, le;
    size_t need = len + strlen(section) + strlen(key) + strlen(value) + 16;
    char *out = malloc(need), *o = out;
    if (ini_find(text, len, section, key, &v, &ve, &se, &ls, &le)) {
        o += sprintf(o, "%.*s%s=%s\r\n%s", (int)ls, text, key, value, text + le);
    } else if (se >= 0) {
        const char *nl = (se > 0 && text[se - 1] != '\n') ? "\r\n" : "";
        o += sprintf(o, "%.*s%s%s=%s\r\n%s", (int)se, text, nl, key, value, text + se);
    } else {
        const char *nl = (len > 0 && text[len - 1] != '\n') ? "\r\n" : "";
        o += sprintf(o, "%s%s[%s]\r\n%s=%s\r\n", text, nl, section, key, value);
    }
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    int ok = f && fwrite(out, 1, o - out, f) == (size_t)(o - out);
    if (f) ok = (fclose(f) == 0) && ok;
    free(path); free(out); free(text);
    return ok;
}

void *LoadLibrary(const char *name)
{
    char *path = unix_path(name);
    void *h = dlopen(path, RTLD_NOW | RTLD_LOCAL);
    free(path);
    if (!h) errno = 126; /* ERROR_MOD_NOT_FOUND */
    return h;
}

void *GetProcAddress(void *module, const char *name)
{
    void *p = dlsym(module, name);
    if (!p) errno = 127; /* ERROR_PROC_NOT_FOUND */
    return p;
}

int FreeLibrary(void *module)
{
    return dlclose(module) == 0;
}

/* Exit status of the last processes started here that have ended, by id. */
static struct { int pid, status; } ended[64];
static int next_slot;

/* 1 and the exit status once pid has ended (waiting for it when block is set), 0 while it runs,
 * -1 on failure. */
static int reap(int pid, int block, int *status)
{
    for (int i = 0; i < 64; i++)
        if (ended[i].pid == pid) { *status = ended[i].status; return 1; }
    int s;
    pid_t r = waitpid(pid, &s, block ? 0 : WNOHANG);
    if (r != pid) return r < 0 ? -1 : 0;
    *status = WIFEXITED(s) ? WEXITSTATUS(s) : 1;
    ended[next_slot].pid = pid;
    ended[next_slot].status = *status;
    next_slot = (next_slot + 1) % 64;
    return 1;
}

typedef struct { int hProcess, hThread, dwProcessId, dwThreadId; } PROCESS_INFORMATION;

int CreateProcessA(const char *app, const char *cmdline, int pa, int ta, int inherit, int flags,
                   int env, int dir, void *startup, PROCESS_INFORMATION *info)
{
    char *cmd = unix_path(cmdline ? cmdline : app);
    char *argv[] = { "sh", "-c", cmd, NULL };
    pid_t pid;
    int rc = posix_spawn(&pid, "/bin/sh", NULL, NULL, argv, environ);
    free(cmd);
    if (rc != 0) { errno = rc; return 0; }
    info->hProcess = info->dwProcessId = pid;
    info->hThread = info->dwThreadId = 0;
    return 1;
}

/* 0 when the process has ended, 258 on timeout, -1 on failure; -1 as the time waits forever. */
int WaitForSingleObject(int handle, int milliseconds)
{
    int status;
    if (milliseconds == -1) return reap(handle, 1, &status) == 1 ? 0 : -1;
    for (int waited = 0;; waited += 10) {
        int r = reap(handle, 0, &status);
        if (r) return r == 1 ? 0 : -1;
        if (waited >= milliseconds) return 258;
        struct timespec t = { 0, 10000000 };
        nanosleep(&t, NULL);
    }
}

int GetExitCodeProcess(int handle, int *code)
{
    int status, r = reap(handle, 0, &status);
    if (r < 0) return 0;
    *code = r == 1 ? status : 259; /* STILL_ACTIVE */
    return 1;
}

int CloseHandle(int handle)
{
    return 1;
}
