/* The little protocol between the user32 stand-in (libwinstubs.so, in get_CtyMng's process) and
 * the logging-program stand-in (Hamlogw.exe). A window of the stand-in listens on two abstract
 * Unix sockets, "win-class:<class>" (FindWindow) and "win-handle:<handle>" (messages to it).
 * A request is four int32 (op, a, b, length) and length bytes; the answer is two int32
 * (result, length) and length bytes. */
#ifndef WINDOW_H
#define WINDOW_H

#include <stddef.h>
#include <stdint.h>
#include <stdlib.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

enum { OP_FIND = 1, OP_COPYDATA = 2, OP_FOREGROUND = 3, OP_QUEUE = 4 };

static socklen_t window_address(struct sockaddr_un *addr, const char *kind, const char *name)
{
    memset(addr, 0, sizeof *addr);
    addr->sun_family = AF_UNIX;
    int n = snprintf(addr->sun_path + 1, sizeof addr->sun_path - 1, "win-%s:%s", kind, name);
    return (socklen_t)(offsetof(struct sockaddr_un, sun_path) + 1 + n);
}

static int write_all(int fd, const void *buf, size_t n)
{
    const char *p = buf;
    while (n > 0) {
        ssize_t k = write(fd, p, n);
        if (k <= 0) return -1;
        p += k;
        n -= (size_t)k;
    }
    return 0;
}

static int read_all(int fd, void *buf, size_t n)
{
    char *p = buf;
    while (n > 0) {
        ssize_t k = read(fd, p, n);
        if (k <= 0) return -1;
        p += k;
        n -= (size_t)k;
    }
    return 0;
}

/* Sends a request to the window's socket; returns the answer (0 when no window answers) and
 * hands back any bytes that came with it in *data (malloc'd) and *length. */
static int call_window(const char *kind, const char *name, int op, int a, int b,
                       const char *bytes, int n, char **data, int *length)
{
    struct sockaddr_un addr;
    socklen_t len = window_address(&addr, kind, name);
    int32_t req[4] = {op, a, b, n}, ans[2] = {0, 0};
    int fd = socket(AF_UNIX, SOCK_STREAM, 0);
    if (data) *data = NULL;
    if (fd < 0) return 0;
    if (connect(fd, (struct sockaddr *)&addr, len) != 0 || write_all(fd, req, sizeof req) != 0 ||
        (n > 0 && write_all(fd, bytes, (size_t)n) != 0) || read_all(fd, ans, sizeof ans) != 0) {
        close(fd);
        return 0;
    }
    if (ans[1] > 0) {
        char *buf = malloc((size_t)ans[1]);
        if (read_all(fd, buf, (size_t)ans[1]) == 0 && data) {
            *data = buf;
            *length = ans[1];
        } else {
            free(buf);
        }
    }
    close(fd);
    return ans[0];
}

#endif
