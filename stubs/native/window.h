/* The little protocol between the user32 stand-in (libwinstubs.so, in get_CtyMng's process) and
 * the logging-program stand-in (Hamlogw.exe). A window of the stand-in listens on two abstract
 * Unix sockets, "win-class:<class>" (FindWindow) and "win-handle:<handle>" (messages to it).
 * A request is four int32 (op, a, b, length) and length bytes; the answer is two int32
 * (result, length) and length bytes. */
#ifndef WINDOW_H
#define WINDOW_H

#include <stddef.h>
#include <stdint.h>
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

#endif
