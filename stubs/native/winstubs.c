/* Stand-in for the Windows DLL calls that get_CtyMng declares, for running it under Mono on Linux
 * (mapped in App.config): kernel32's INI calls, urlmon's URLDownloadToFileA and user32's
 * FindWindow, SendMessage and SetForegroundWindow. The user32 calls talk to the logging-program
 * stand-in (Hamlogw.exe) through window.h. */
#define _GNU_SOURCE
#include <ctype.h>
#include <stddef.h>
#include <stdlib.h>
#include <strings.h>
#include <sys/mman.h>
#include <curl/curl.h>
#include <X11/Xlib.h>
#include "window.h"

/* ---- kernel32: INI files ---- */

/* A copy of a Windows path with "\" turned into "/". */
static char *unix_path(const char *path)
{
    char *p = strdup(path);
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

/* The file's lines, without their line ends; *count gets their number. */
static char **read_lines(const char *path, int *count)
{
    char **lines = NULL, *line = NULL;
    size_t cap = 0;
    ssize_t n;
    *count = 0;
    char *p = unix_path(path);
    FILE *f = fopen(p, "r");
    free(p);
    if (!f) return NULL;
    while ((n = getline(&line, &cap, f)) >= 0) {
        while (n > 0 && (line[n - 1] == '\n' || line[n - 1] == '\r')) line[--n] = 0;
        lines = realloc(lines, sizeof(char *) * (*count + 1));
        lines[(*count)++] = strdup(line);
    }
    free(line);
    fclose(f);
    return lines;
}

static void free_lines(char **lines, int count)
{
    for (int i = 0; i < count; i++) free(lines[i]);
    free(lines);
}

static const char *skip_blanks(const char *s)
{
    while (*s == ' ' || *s == '\t') s++;
    return s;
}

/* 1 when line is the header "[section]". */
static int is_section(const char *line, const char *section)
{
    line = skip_blanks(line);
    size_t n = strlen(section);
    return line[0] == '[' && strncasecmp(line + 1, section, n) == 0 && line[1 + n] == ']';
}

/* The value when line is "key=value", else NULL. */
static const char *key_value(const char *line, const char *key)
{
    line = skip_blanks(line);
    size_t n = strlen(key);
    if (strncasecmp(line, key, n) != 0) return NULL;
    line = skip_blanks(line + n);
    return *line == '=' ? skip_blanks(line + 1) : NULL;
}

/* Index of the line holding key in section, or -1; *section_at and *section_end get the
 * section's header and the line after its last line (-1 without the section). */
static int find_key(char **lines, int count, const char *section, const char *key,
                    int *section_at, int *section_end)
{
    int found = -1, in = 0;
    *section_at = *section_end = -1;
    for (int i = 0; i < count; i++) {
        const char *l = skip_blanks(lines[i]);
        if (l[0] == '[') {
            if (in) break;
            in = is_section(l, section);
            if (in) *section_at = i;
            continue;
        }
        if (!in) continue;
        if (*l) *section_end = i + 1;
        if (found < 0 && key_value(l, key)) found = i;
    }
    if (*section_at >= 0 && *section_end < 0) *section_end = *section_at + 1;
    return found;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    int count, at, end;
    char **lines = read_lines(file, &count);
    int i = find_key(lines, count, section, key, &at, &end);
    const char *value = i >= 0 ? key_value(lines[i], key) : (def ? def : "");
    int n = 0;
    if (size > 0) {
        n = (int)strlen(value);
        if (n > size - 1) n = size - 1;
        memcpy(buffer, value, (size_t)n);
        buffer[n] = 0;
    }
    free_lines(lines, count);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    int count, at, end;
    char **lines = read_lines(file, &count);
    int i = find_key(lines, count, section, key, &at, &end);
    char *p = unix_path(file);
    FILE *f = fopen(p, "w");
    free(p);
    if (!f) {
        free_lines(lines, count);
        return 0;
    }
    for (int k = 0; k <= count; k++) {
        if (value && i < 0 && k == end) fprintf(f, "%s=%s\r\n", key, value);
        if (k == count) break;
        if (k == i) {
            if (value) fprintf(f, "%s=%s\r\n", key, value);
            continue;
        }
        fprintf(f, "%s\r\n", lines[k]);
    }
    if (value && at < 0) fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    fclose(f);
    free_lines(lines, count);
    return 1;
}

/* ---- urlmon ---- */

/* A URL aimed at STUB_WEB_BASE when it is set: "https://host/path" becomes
 * "$STUB_WEB_BASE/host/path". */
static char *stub_url(const char *url)
{
    const char *base = getenv("STUB_WEB_BASE");
    const char *rest = strstr(url, "://");
    char *out;
    if (!base || !*base || !rest) return strdup(url);
    if (asprintf(&out, "%s/%s", base, rest + 3) < 0) return NULL;
    return out;
}

int URLDownloadToFileA(void *caller, const char *url, const char *file, int reserved, void *cb)
{
    const int failed = (int)0x800C0005; /* INET_E_RESOURCE_NOT_FOUND */
    char *target = unix_path(file), *part, *address = stub_url(url);
    int ok = 0;
    if (asprintf(&part, "%s.part", target) < 0) return failed;
    FILE *f = fopen(part, "wb");
    CURL *curl = curl_easy_init();
    if (f && curl && address) {
        curl_easy_setopt(curl, CURLOPT_URL, address);
        curl_easy_setopt(curl, CURLOPT_WRITEDATA, f);
        curl_easy_setopt(curl, CURLOPT_FOLLOWLOCATION, 1L);
        curl_easy_setopt(curl, CURLOPT_FAILONERROR, 1L);
        ok = curl_easy_perform(curl) == CURLE_OK;
    }
    if (curl) curl_easy_cleanup(curl);
    if (f && fclose(f) != 0) ok = 0;
    if (ok) ok = rename(part, target) == 0;
    if (!ok) unlink(part);
    free(part);
    free(target);
    free(address);
    return ok ? 0 : failed;
}

/* ---- user32 ---- */

typedef struct {
    intptr_t dwData;
    int cbData;
    char *lpData;
} COPYDATASTRUCT;

static int call_handle(int hwnd, int op, int a, int b, const char *bytes, int n, char **data,
                       int *length)
{
    char name[16];
    snprintf(name, sizeof name, "%d", hwnd);
    return call_window("handle", name, op, a, b, bytes, n, data, length);
}

void *FindWindow(const char *class_name, const char *window_name)
{
    if (!class_name) return NULL;
    return (void *)(intptr_t)call_window("class", class_name, OP_FIND, 0, 0, NULL, 0, NULL, NULL);
}

/* A new block of size bytes below 2 GiB, or NULL when no place there is free: the first free
 * place from 1 MiB on, in steps of 1 MiB (a multiple of every page size). A kernel that does not
 * know MAP_FIXED_NOREPLACE takes the address as a hint only, so the block must be where asked. */
static void *map_low(size_t size)
{
    for (uintptr_t at = 0x100000; at + size <= 0x80000000u; at += 0x100000) {
        void *block = mmap((void *)at, size, PROT_READ | PROT_WRITE,
                           MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
        if (block == (void *)at) return block;
        if (block != MAP_FAILED) munmap(block, size);
    }
    return NULL;
}

/* Posts WM_COPYDATA with the bytes to the form, as Mono's X11 driver takes a posted message:
 * a ClientMessage "_SWF_PostMessageAtom" with {hwnd, message, wParam, lParam}. The data block
 * lies below 2 GiB, since the X11 wire carries 32 bits of lParam. */
static void post_copydata(long form, long sender, const char *bytes, int n)
{
    static Display *display;
    if (!display && !(display = XOpenDisplay(NULL))) return;
    COPYDATASTRUCT *cds = map_low(sizeof *cds + (size_t)n + 1);
    if (!cds) return;
    cds->lpData = (char *)(cds + 1);
    memcpy(cds->lpData, bytes, (size_t)n);
    cds->lpData[n] = 0;
    cds->cbData = n + 1;
    cds->dwData = 0;
    XEvent ev;
    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = (Window)form;
    ev.xclient.message_type = XInternAtom(display, "_SWF_PostMessageAtom", False);
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = form;
    ev.xclient.data.l[1] = 0x4A; /* WM_COPYDATA */
    ev.xclient.data.l[2] = sender;
    ev.xclient.data.l[3] = (long)(intptr_t)cds;
    XSendEvent(display, (Window)form, False, NoEventMask, &ev);
    XFlush(display);
}

/* Hands WM_COPYDATA to the window and returns its answer. With cbData above 0 the bytes handed
 * on are the text at lpData up to its end: Mono marshals it as UTF-8, whose length can differ
 * from cbData, which the program counts in code page 932. A contact that the window has waiting
 * comes back with the answer and is posted to the sending form (wParam). */
void *SendMessage(void *hwnd, int msg, void *wparam, COPYDATASTRUCT *cds)
{
    char *contact;
    int length = 0;
    if (msg != 0x4A || !cds) return NULL;
    int n = cds->cbData > 0 && cds->lpData ? (int)strlen(cds->lpData) : 0;
    int answer = call_handle((int)(intptr_t)hwnd, OP_COPYDATA, (int)cds->dwData, cds->cbData,
                             cds->lpData, n, &contact, &length);
    if (contact) {
        post_copydata((long)(intptr_t)wparam, (long)(intptr_t)hwnd, contact, length);
        free(contact);
    }
    return (void *)(intptr_t)answer;
}

void *SetForegroundWindow(int hwnd)
{
    return (void *)(intptr_t)call_handle(hwnd, OP_FOREGROUND, hwnd, 0, NULL, 0, NULL, NULL);
}
