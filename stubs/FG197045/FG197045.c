/* Stand-in for FG197045.dll, the native library of the EMV terminal (a Windows DLL that can't be had here).
 * ipos_Init keeps the callback. ipos_Write carries each message to the EMV terminal stand-in
 * (stubs/EmvTerminal) over loopback TCP port FG197045_PORT (default 47200), as a 4-byte big-endian
 * length and its bytes, connecting on first use. A reader thread takes each whole message coming back
 * and, once ipos_Write has returned, announces it through the callback (lParam = its length) from a
 * short-lived thread that it creates and joins at once: the reader itself never enters the runtime, which
 * lets go of a native thread when that thread ends, so a program ends when its Main returns, link open or
 * not. ipos_Read, called from inside the callback, hands it over. ipos_Close closes the connection. */
#include <arpa/inet.h>
#include <errno.h>
#include <netinet/in.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

typedef int (*callback_t)(unsigned int wParam, unsigned int lParam);

static callback_t callback;
static int sock = -1;
static pthread_mutex_t write_lock = PTHREAD_MUTEX_INITIALIZER;
static unsigned char *message;
static uint32_t message_len;

static int recv_all(int fd, unsigned char *data, size_t len) {
    while (len > 0) {
        ssize_t n = recv(fd, data, len, 0);
        if (n < 0 && errno == EINTR) continue; /* a signal of the runtime, not the end of the link */
        if (n <= 0) return 0;
        data += n;
        len -= (size_t)n;
    }
    return 1;
}

static void *announce(void *arg) {
    callback(0, message_len);
    return NULL;
}

static void *reader(void *arg) {
    int fd = (int)(intptr_t)arg;
    uint32_t header;
    pthread_t announcer;
    while (recv_all(fd, (unsigned char *)&header, 4)) {
        uint32_t len = ntohl(header);
        unsigned char *body = malloc(len ? len : 1);
        if (body == NULL || !recv_all(fd, body, len)) {
            free(body);
            break;
        }
        /* The app arms its wait only after ipos_Write returns: announce once no write is under way. */
        usleep(50000);
        pthread_mutex_lock(&write_lock);
        pthread_mutex_unlock(&write_lock);
        message = body;
        message_len = len;
        if (callback != NULL && pthread_create(&announcer, NULL, announce, NULL) == 0) pthread_join(announcer, NULL);
        message = NULL;
        free(body);
    }
    pthread_mutex_lock(&write_lock);
    if (sock == fd) {
        close(sock);
        sock = -1;
    }
    pthread_mutex_unlock(&write_lock);
    return NULL;
}

int ipos_Init(int handle, unsigned int msg, callback_t cb, int id) {
    callback = cb;
    return 0;
}

int ipos_Write(const unsigned char *data, int len, int id) {
    uint32_t header = htonl((uint32_t)len);
    int result = -1;
    pthread_mutex_lock(&write_lock);
    if (sock < 0) {
        const char *port = getenv("FG197045_PORT");
        struct sockaddr_in addr;
        pthread_t thread;
        memset(&addr, 0, sizeof addr);
        addr.sin_family = AF_INET;
        addr.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
        addr.sin_port = htons((unsigned short)(port && *port ? atoi(port) : 47200));
        sock = socket(AF_INET, SOCK_STREAM, 0);
        if (sock >= 0 && connect(sock, (struct sockaddr *)&addr, sizeof addr) == 0) {
            pthread_create(&thread, NULL, reader, (void *)(intptr_t)sock);
            pthread_detach(thread);
        } else if (sock >= 0) {
            close(sock);
            sock = -1;
        }
    }
    if (sock >= 0 && send(sock, &header, 4, MSG_NOSIGNAL) == 4 && send(sock, data, (size_t)len, MSG_NOSIGNAL) == len)
        result = 0;
    pthread_mutex_unlock(&write_lock);
    return result;
}

int ipos_Read(unsigned char *data, int maxLen, int *dataLen, int id) {
    uint32_t n;
    if (message == NULL) return -1;
    n = message_len < (uint32_t)maxLen ? message_len : (uint32_t)maxLen;
    memcpy(data, message, n);
    *dataLen = (int)n;
    return 0;
}

int ipos_Close(int id) {
    pthread_mutex_lock(&write_lock);
    if (sock >= 0) {
        shutdown(sock, SHUT_RDWR);
        close(sock);
    }
    sock = -1;
    pthread_mutex_unlock(&write_lock);
    return 0;
}
