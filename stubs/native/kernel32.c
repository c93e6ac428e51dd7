/* Stand-in for the Windows DLL kernel32.dll (built as libkernel32.so, which Mono loads for
 * `Declare ... Lib "kernel32"`): the named-pipe, handle, memory and last-error calls that
 * 004_SAMnetSrv/src/Globals.vb declares, with the argument forms declared there.
 * A pipe \\.\pipe\NAME is a Unix-domain stream socket $SAMNET_PIPE_DIR/name (default
 * /tmp/samnet-pipes; pipe names ignore case, as on Windows, so the file name is lower case).
 * Pipes work in message mode: each write travels as a 4-byte length and its bytes, so one
 * WriteFile is one ReadFile; a message larger than the read buffer gives ERROR_MORE_DATA and
 * the rest on the next ReadFile. */
#define _GNU_SOURCE
#include <ctype.h>
#include <errno.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_TOO_MANY_OPEN_FILES 4
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_BROKEN_PIPE 109
#define ERROR_SEM_TIMEOUT 121
#define ERROR_INVALID_NAME 123
#define ERROR_PIPE_BUSY 231
#define ERROR_NO_DATA 232
#define ERROR_PIPE_NOT_CONNECTED 233
#define ERROR_MORE_DATA 234
#define ERROR_PIPE_CONNECTED 535

static __thread int last_error;

int GetLastError(void) { return last_error; }

static int fail(int err) { last_error = err; return 0; }

/* One server end made by CreateNamedPipeA; the handle is 4 * (index + 1), as Windows handles
 * are multiples of 4. left counts the bytes of the current message not yet read. */
typedef struct { int used, listen_fd, conn_fd; uint32_t left; char path[sizeof(((struct sockaddr_un *)0)->sun_path)]; } pipe_t;
#define MAX_PIPES 64
static pipe_t pipes[MAX_PIPES];
static pthread_mutex_t pipes_lock = PTHREAD_MUTEX_INITIALIZER;

static pipe_t *get_pipe(int h) {
    int i = h / 4 - 1;
    if (h % 4 != 0 || i < 0 || i >= MAX_PIPES || !pipes[i].used) { last_error = ERROR_INVALID_HANDLE; return NULL; }
    return &pipes[i];
}

static const char *pipe_dir(void) {
    const char *dir = getenv("SAMNET_PIPE_DIR");
    return dir && *dir ? dir : "/tmp/samnet-pipes";
}

/* \\.\pipe\NAME -> the socket's address; -1 for another form of name. */
static int pipe_addr(const char *name, struct sockaddr_un *a) {
    const char *prefix = "\\\\.\\pipe\\";
    size_t n, plen = strlen(prefix);
    if (!name || strncasecmp(name, prefix, plen) != 0 || !name[plen]) { last_error = ERROR_INVALID_NAME; return -1; }
    memset(a, 0, sizeof *a);
    a->sun_family = AF_UNIX;
    n = snprintf(a->sun_path, sizeof a->sun_path, "%s/", pipe_dir());
    for (name += plen; *name; name++) {
        if (n >= sizeof a->sun_path - 1) { last_error = ERROR_INVALID_NAME; return -1; }
        a->sun_path[n++] = *name == '/' ? '_' : tolower((unsigned char)*name);
    }
    return 0;
}

/* Moves n bytes; returns how many moved before end of stream or an error. */
static size_t move_all(int fd, void *buf, size_t n, int reading) {
    size_t done = 0;
    while (done < n) {
        ssize_t r = reading ? recv(fd, (char *)buf + done, n - done, 0)
                            : send(fd, (char *)buf + done, n - done, MSG_NOSIGNAL);
        if (r < 0 && errno == EINTR) continue;
        if (r <= 0) break;
        done += r;
    }
    return done;
}

static int write_msg(int fd, const void *buf, int n) {
    uint32_t len = n > 0 ? n : 0;
    if (move_all(fd, &len, 4, 0) != 4 || move_all(fd, (void *)buf, len, 0) != len) return fail(ERROR_NO_DATA);
    return 1;
}

/* Reads the next message, or the rest of the current one, into buf. */
static int read_msg(int fd, uint32_t *left, unsigned char *buf, int size, int *nread) {
    uint32_t n, room = size > 0 ? size : 0;
    *nread = 0;
    if (*left == 0 && move_all(fd, left, 4, 1) != 4) return fail(ERROR_BROKEN_PIPE);
    n = *left < room ? *left : room;
    if (move_all(fd, buf, n, 1) != n) { *left = 0; return fail(ERROR_BROKEN_PIPE); }
    *left -= n;
    *nread = n;
    return *left ? fail(ERROR_MORE_DATA) : 1;
}

int CreateNamedPipeA(const char *name, int openMode, int pipeMode, int maxInstances, int outBufferSize,
                     int inBufferSize, int defaultTimeOut, void *securityAttributes) {
    struct sockaddr_un a;
    int fd, i, err = 0;
    if (pipe_addr(name, &a) < 0) return -1;
    mkdir(pipe_dir(), 0777);
    fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (bind(fd, (struct sockaddr *)&a, sizeof a) < 0 && errno == EADDRINUSE) {
        /* The socket file is left by a process that ended, or another one serves the name. */
        int probe = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
        int live = connect(probe, (struct sockaddr *)&a, sizeof a) == 0;
        close(probe);
        if (live) err = ERROR_PIPE_BUSY;
        else if (unlink(a.sun_path) < 0 || bind(fd, (struct sockaddr *)&a, sizeof a) < 0) err = ERROR_ACCESS_DENIED;
    }
    if (!err && listen(fd, SOMAXCONN) < 0) err = ERROR_ACCESS_DENIED;
    pthread_mutex_lock(&pipes_lock);
    for (i = 0; !err && i < MAX_PIPES && pipes[i].used; i++) {}
    if (!err && i == MAX_PIPES) err = ERROR_TOO_MANY_OPEN_FILES;
    if (!err) {
        pipes[i] = (pipe_t){ .used = 1, .listen_fd = fd, .conn_fd = -1 };
        strcpy(pipes[i].path, a.sun_path);
    }
    pthread_mutex_unlock(&pipes_lock);
    if (err) { close(fd); last_error = err; return -1; }
    return 4 * (i + 1);
}

/* Waits for one client. */
int ConnectNamedPipe(int hNamedPipe, int overlapped) {
    pipe_t *p = get_pipe(hNamedPipe);
    int c;
    if (!p) return 0;
    if (p->conn_fd >= 0) return fail(ERROR_PIPE_CONNECTED);
    c = accept4(p->listen_fd, NULL, NULL, SOCK_CLOEXEC);
    if (c < 0) return fail(ERROR_INVALID_HANDLE);
    p->conn_fd = c;
    p->left = 0;
    return 1;
}

int DisconnectNamedPipe(int hNamedPipe) {
    pipe_t *p = get_pipe(hNamedPipe);
    if (!p) return 0;
    if (p->conn_fd < 0) return fail(ERROR_PIPE_NOT_CONNECTED);
    close(p->conn_fd);
    p->conn_fd = -1;
    return 1;
}

/* Globals.vb: ByRef lpBuffer() As Byte, so the data is behind a pointer to a pointer. */
int WriteFile(int hFile, unsigned char **buffer, int toWrite, int *written, int overlapped) {
    pipe_t *p = get_pipe(hFile);
    *written = 0;
    if (!p) return 0;
    if (p->conn_fd < 0) return fail(ERROR_PIPE_NOT_CONNECTED);
    if (!write_msg(p->conn_fd, toWrite > 0 ? *buffer : NULL, toWrite)) return 0;
    *written = toWrite > 0 ? toWrite : 0;
    return 1;
}

/* Globals.vb: ByVal lpBuffer() As Byte, so the data itself. */
int ReadFile(int hFile, unsigned char *buffer, int toRead, int *nread, int overlapped) {
    pipe_t *p = get_pipe(hFile);
    *nread = 0;
    if (!p) return 0;
    if (p->conn_fd < 0) return fail(ERROR_PIPE_NOT_CONNECTED);
    return read_msg(p->conn_fd, &p->left, buffer, toRead, nread);
}

/* Sockets keep no data in this process, so there is nothing to flush. */
int FlushFileBuffers(int hFile) { return get_pipe(hFile) != NULL; }

int CloseHandle(int hObject) {
    pipe_t *p;
    pthread_mutex_lock(&pipes_lock);
    p = get_pipe(hObject);
    if (p) {
        if (p->conn_fd >= 0) close(p->conn_fd);
        shutdown(p->listen_fd, SHUT_RDWR); /* wakes a ConnectNamedPipe waiting on it */
        close(p->listen_fd);
        unlink(p->path);
        p->used = 0;
    }
    pthread_mutex_unlock(&pipes_lock);
    return p != NULL;
}

/* Connects, writes one message, waits up to timeOut ms (-1: for ever, 0: the default 50 ms) for
 * the answer, reads it and closes. Nobody listening gives ERROR_FILE_NOT_FOUND. */
int CallNamedPipeA(const char *name, unsigned char *inBuffer, int inBufferSize, unsigned char *outBuffer,
                   int outBufferSize, int *bytesRead, int timeOut) {
    struct sockaddr_un a;
    struct pollfd pf;
    uint32_t left = 0;
    int fd, ok, r;
    *bytesRead = 0;
    if (pipe_addr(name, &a) < 0) return 0;
    fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (connect(fd, (struct sockaddr *)&a, sizeof a) < 0) { close(fd); return fail(ERROR_FILE_NOT_FOUND); }
    ok = write_msg(fd, inBuffer, inBufferSize);
    if (ok) {
        pf = (struct pollfd){ .fd = fd, .events = POLLIN };
        do r = poll(&pf, 1, timeOut == 0 ? 50 : timeOut); while (r < 0 && errno == EINTR);
        ok = r > 0 ? read_msg(fd, &left, outBuffer, outBufferSize, bytesRead) : fail(ERROR_SEM_TIMEOUT);
    }
    close(fd);
    return ok;
}

/* GMEM_FIXED memory: the VB code keeps the address in an Integer, so it is mapped below 2 GB;
 * mapped memory is zeroed, which also serves GMEM_ZEROINIT. */
int GlobalAlloc(int flags, int bytes) {
    size_t size = (size_t)(bytes > 0 ? bytes : 0) + 16;
    char *m = mmap(NULL, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS
#ifdef MAP_32BIT
                   | MAP_32BIT
#endif
                   , -1, 0);
    if (m == MAP_FAILED) return fail(ERROR_NOT_ENOUGH_MEMORY);
    *(size_t *)m = size;
    return (int)(intptr_t)(m + 16);
}

/* Returns 0 when freed, as Windows does. */
int GlobalFree(int hMem) {
    char *m = (char *)(intptr_t)hMem - 16;
    if (!hMem) return 0;
    munmap(m, *(size_t *)m);
    return 0;
}
