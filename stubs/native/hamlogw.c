/* Stand-in for the logging program (Hamlogw.exe, window class "TThwin") that get_CtyMng works
 * beside. Built under that file name so that the program finds it among the processes.
 *   Hamlogw.exe                              owns "TThwin" and prints each command it receives
 *   Hamlogw.exe send CALL DATE CODE QTH      hands a contact to the running one, which sends it
 *                                            to get_CtyMng with its answer to the next message;
 *                                            contacts handed on together go one by one, in order */
#include <poll.h>
#include "window.h"

#define FIELDS 15
#define QUEUED 64

/* Line i (0-based, CRLF-separated) of a DATA.TXT record, copied into out. */
static void record_line(const char *record, int i, char *out, size_t size)
{
    const char *p = record;
    for (; i > 0 && p; i--) {
        p = strchr(p, '\n');
        if (p) p++;
    }
    size_t n = 0;
    if (p) {
        n = strcspn(p, "\r\n");
        if (n >= size) n = size - 1;
        memcpy(out, p, n);
    }
    out[n] = 0;
}

static void print_command(int command, const char *text)
{
    if (command == 15) {
        static const struct { int line; const char *name; } shown[] = {
            {8, "code"}, {10, "QSL"}, {12, "QTH"}, {13, "Remarks1"}, {14, "Remarks2"}};
        char value[512];
        printf("15 DATA.TXT:");
        for (size_t k = 0; k < sizeof shown / sizeof shown[0]; k++) {
            record_line(text, shown[k].line, value, sizeof value);
            printf(" %s=[%s]", shown[k].name, value);
        }
        printf("\n");
    } else if (command == 30) {
        printf("30 %s\n", text);
    } else {
        printf("%d%s%s\n", command, *text ? " " : "", text);
    }
}

static int listen_on(const char *kind, const char *name)
{
    struct sockaddr_un addr;
    socklen_t len = window_address(&addr, kind, name);
    int fd = socket(AF_UNIX, SOCK_STREAM, 0);
    if (fd < 0 || bind(fd, (struct sockaddr *)&addr, len) != 0 || listen(fd, 8) != 0) {
        fprintf(stderr, "Hamlogw: cannot own %s:%s\n", kind, name);
        exit(1);
    }
    return fd;
}

static void run_window(void)
{
    char handle_name[16];
    int handle = (int)getpid();
    char *pending[QUEUED];
    int pending_length[QUEUED], first = 0, count = 0;
    snprintf(handle_name, sizeof handle_name, "%d", handle);
    struct pollfd fds[2] = {{listen_on("class", "TThwin"), POLLIN, 0},
                            {listen_on("handle", handle_name), POLLIN, 0}};
    printf("TThwin handle %d\n", handle);
    fflush(stdout);
    for (;;) {
        if (poll(fds, 2, -1) < 0) continue;
        for (int s = 0; s < 2; s++) {
            if (!(fds[s].revents & POLLIN)) continue;
            int fd = accept(fds[s].fd, NULL, NULL);
            int32_t req[4], ans[2] = {handle, 0};
            if (fd < 0) continue;
            if (read_all(fd, req, sizeof req) != 0 || req[3] < 0 || req[3] > 1 << 20) {
                close(fd);
                continue;
            }
            char *text = calloc(1, (size_t)req[3] + 1);
            if (read_all(fd, text, (size_t)req[3]) != 0) req[0] = 0;
            switch (req[0]) {
            case OP_COPYDATA:
                print_command(req[1], text);
                if (count > 0) ans[1] = pending_length[first];
                break;
            case OP_FOREGROUND:
                printf("SetForegroundWindow %d\n", req[1]);
                break;
            case OP_QUEUE:
                if (count == QUEUED) break;
                pending[(first + count) % QUEUED] = text;
                pending_length[(first + count) % QUEUED] = req[3];
                count++;
                text = NULL;
                printf("contact queued\n");
                break;
            }
            fflush(stdout);
            if (write_all(fd, ans, sizeof ans) == 0 && ans[1] > 0 &&
                write_all(fd, pending[first], (size_t)ans[1]) == 0) {
                free(pending[first]);
                first = (first + 1) % QUEUED;
                count--;
            }
            free(text);
            close(fd);
        }
    }
}

/* Lays the contact out as the program reads it: CRLF-separated lines, 1 call, 2 date, 8 code,
 * 12 QTH. */
static int send_contact(char **argv)
{
    const char *field[FIELDS] = {0};
    char record[2048] = "";
    field[1] = argv[0];
    field[2] = argv[1];
    field[8] = argv[2];
    field[12] = argv[3];
    for (int i = 0; i < FIELDS; i++) {
        if (i > 0) strncat(record, "\r\n", sizeof record - strlen(record) - 1);
        if (field[i]) strncat(record, field[i], sizeof record - strlen(record) - 1);
    }
    /* The window answers with its handle, never 0. */
    if (call_window("class", "TThwin", OP_QUEUE, 0, 0, record, (int)strlen(record), NULL, NULL) == 0) {
        fprintf(stderr, "Hamlogw: no TThwin window is running\n");
        return 1;
    }
    return 0;
}

int main(int argc, char **argv)
{
    if (argc == 6 && strcmp(argv[1], "send") == 0) return send_contact(argv + 2);
    if (argc != 1) {
        fprintf(stderr, "usage: Hamlogw.exe [send CALL DATE CODE QTH]\n");
        return 2;
    }
    run_window();
    return 0;
}
