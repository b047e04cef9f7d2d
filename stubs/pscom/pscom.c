/* Stand-in for pscom.dll, the serial library of the P2100 terminal (a Windows DLL that can't be had here).
 * It carries what P2100 writes to the terminal stand-in (stubs/P2100Terminal) over loopback TCP, on port
 * PSCOM_BASE_PORT (default 47100) plus the port number the code passes, and hands back what the terminal
 * sends. Each message goes as a 4-byte big-endian length and its bytes. Mono hands strings over as UTF-8:
 * they are turned back into the one-byte characters the code wrote. */
#include <arpa/inet.h>
#include <errno.h>
#include <netinet/in.h>
#include <poll.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

#define OK 1
#define READ_ERROR -100
#define WRITE_ERROR -101
#define PORT_ERROR -104
#define NO_DATA_RECEIVED -107

static int sock = -1;
static int protocol;

static int send_all(const unsigned char *data, size_t len) {
    while (len > 0) {
        ssize_t n = send(sock, data, len, MSG_NOSIGNAL);
        if (n < 0 && errno == EINTR) continue;
        if (n <= 0) return 0;
        data += n;
        len -= (size_t)n;
    }
    return 1;
}

static int recv_all(unsigned char *data, size_t len) {
    while (len > 0) {
        ssize_t n = recv(sock, data, len, 0);
        if (n < 0 && errno == EINTR) continue;
        if (n <= 0) return 0;
        data += n;
        len -= (size_t)n;
    }
    return 1;
}

/* Whether data comes within ms. The runtime's signals (Mono sends them to every thread) interrupt
 * poll: it is then called again for the time that is left, so a signal cuts no wait short. */
static int data_within(int ms) {
    struct pollfd pfd;
    struct timespec start, now;
    int left = ms, ready;
    pfd.fd = sock;
    pfd.events = POLLIN;
    clock_gettime(CLOCK_MONOTONIC, &start);
    while ((ready = poll(&pfd, 1, left)) < 0 && errno == EINTR) {
        clock_gettime(CLOCK_MONOTONIC, &now);
        left = ms - (int)((now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000);
        if (left < 0) left = 0;
    }
    return ready > 0;
}

int PS101SetProtocol(int iProtocol) {
    protocol = iProtocol;
    return OK;
}

int PS101ComClose(void) {
    if (sock >= 0) close(sock);
    sock = -1;
    return OK;
}

int PS101ComSetupAndOpen(int iPort, int dwBaudRate, unsigned char bByteSize, unsigned char bParityType, unsigned char bEtxInLrc) {
    const char *base = getenv("PSCOM_BASE_PORT");
    struct sockaddr_in addr;
    PS101ComClose();
    if (iPort < 0) return PORT_ERROR;
    memset(&addr, 0, sizeof addr);
    addr.sin_family = AF_INET;
    addr.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    addr.sin_port = htons((unsigned short)((base && *base ? atoi(base) : 47100) + iPort));
    sock = socket(AF_INET, SOCK_STREAM, 0);
    if (sock < 0 || connect(sock, (struct sockaddr *)&addr, sizeof addr) != 0) {
        PS101ComClose();
        return PORT_ERROR;
    }
    return OK;
}

int PS101IsComOpen(void) {
    return sock >= 0;
}

int PS101WriteString(const char *lpOutBuffer, int dwOutBufferSize) {
    size_t len = strlen(lpOutBuffer), n = 0, i;
    unsigned char *out = malloc(len + 4);
    uint32_t header;
    int ok;
    if (sock < 0 || out == NULL) {
        free(out);
        return WRITE_ERROR;
    }
    for (i = 0; i < len; i++) {
        unsigned char c = (unsigned char)lpOutBuffer[i];
        if ((c & 0xE0) == 0xC0 && i + 1 < len) { /* two-byte UTF-8: a character up to 0x7FF */
            c = (unsigned char)(((c & 0x1F) << 6) | ((unsigned char)lpOutBuffer[i + 1] & 0x3F));
            i++;
        }
        out[4 + n++] = c;
    }
    header = htonl((uint32_t)n);
    memcpy(out, &header, 4);
    ok = send_all(out, n + 4);
    free(out);
    return ok ? OK : WRITE_ERROR;
}

int PS101ReadString(char *lpInBuffer, int lpInBufferSize, int dwWaitTime) {
    uint32_t header, len, i;
    unsigned char c;
    if (sock < 0) return READ_ERROR;
    if (!data_within(dwWaitTime)) return NO_DATA_RECEIVED;
    if (!recv_all((unsigned char *)&header, 4)) {
        PS101ComClose();
        return READ_ERROR;
    }
    len = ntohl(header);
    for (i = 0; i < len; i++) {
        if (!recv_all(&c, 1)) {
            PS101ComClose();
            return READ_ERROR;
        }
        if ((int)i < lpInBufferSize) lpInBuffer[i] = (char)c;
    }
    if (len == 0) return NO_DATA_RECEIVED;
    return (int)len < lpInBufferSize ? (int)len : lpInBufferSize;
}

int PS101WriteReadString(const char *lpOutBuffer, int dwOutBufferSize, char *lpInBuffer, int lpInBufferSize, int dwWaitTime) {
    int result = PS101WriteString(lpOutBuffer, dwOutBufferSize);
    if (result != OK) return result;
    return PS101ReadString(lpInBuffer, lpInBufferSize, dwWaitTime);
}
