/*
 * Stand-in for Wtsapi32.dll (Remote Desktop virtual channel, server side), mapped by Mono through
 * the dllmap in valvivex.ServiceModel.Channels.VirtualChannel.dll.config.
 * The channel is a TCP connection to 127.0.0.1:$VCHANNEL_STUB_PORT, where the stand-in of the
 * client add-in (VChannelClient.exe) listens. On the socket each message travels as a 4-byte
 * little-endian length and its bytes. Reads hand a message out as the server API does for a client
 * that writes with the protocol option: chunks of at most 1600 bytes, each preceded by an 8-byte
 * CHANNEL_PDU_HEADER (total length, flags FIRST/LAST). A read that times out returns FALSE.
 */
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <poll.h>
#include <pthread.h>
#include <arpa/inet.h>
#include <netinet/in.h>
#include <sys/socket.h>

#define CHANNEL_CHUNK_LENGTH 1600
#define CHANNEL_FLAG_FIRST 0x01
#define CHANNEL_FLAG_LAST 0x02

typedef struct {
    int fd;
    pthread_mutex_t lock;
    unsigned char *message;
    unsigned int length;
    unsigned int offset;
} channel_t;

static int read_all(int fd, void *buffer, size_t size)
{
    size_t done = 0;
    while (done < size) {
        ssize_t n = recv(fd, (char *)buffer + done, size - done, 0);
        if (n <= 0) return 0;
        done += (size_t)n;
    }
    return 1;
}

void *WTSVirtualChannelOpenEx(int sessionId, const char *virtualName, int flags)
{
    const char *port = getenv("VCHANNEL_STUB_PORT");
    struct sockaddr_in address;
    channel_t *channel;
    int fd;
    (void)sessionId; (void)virtualName; (void)flags;
    if (port == NULL) return NULL;
    fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0) return NULL;
    memset(&address, 0, sizeof(address));
    address.sin_family = AF_INET;
    address.sin_port = htons((unsigned short)atoi(port));
    address.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    if (connect(fd, (struct sockaddr *)&address, sizeof(address)) != 0) {
        close(fd);
        return NULL;
    }
    channel = calloc(1, sizeof(channel_t));
    channel->fd = fd;
    pthread_mutex_init(&channel->lock, NULL);
    return channel;
}

void *WTSVirtualChannelOpen(void *server, int sessionId, const char *virtualName)
{
    (void)server;
    return WTSVirtualChannelOpenEx(sessionId, virtualName, 0);
}

int WTSVirtualChannelWrite(void *handle, const unsigned char *data, int length, int *bytesWritten)
{
    channel_t *channel = handle;
    unsigned int size = (unsigned int)length;
    *bytesWritten = 0;
    if (channel == NULL || send(channel->fd, &size, 4, MSG_NOSIGNAL) != 4) return 0;
    if (length > 0 && send(channel->fd, data, (size_t)length, MSG_NOSIGNAL) != length) return 0;
    *bytesWritten = length;
    return 1;
}

int WTSVirtualChannelRead(void *handle, unsigned int timeout, unsigned char *buffer, unsigned int bufferSize, unsigned int *bytesRead)
{
    channel_t *channel = handle;
    unsigned int chunk, flags = 0;
    int result = 0;
    *bytesRead = 0;
    if (channel == NULL) return 0;
    pthread_mutex_lock(&channel->lock);
    if (channel->fd < 0) goto done;
    if (channel->message == NULL) {
        struct pollfd p = { channel->fd, POLLIN, 0 };
        unsigned int length;
        if (poll(&p, 1, (int)timeout) <= 0 || !read_all(channel->fd, &length, 4)) goto done;
        channel->message = malloc(length ? length : 1);
        if (!read_all(channel->fd, channel->message, length)) {
            free(channel->message);
            channel->message = NULL;
            goto done;
        }
        channel->length = length;
        channel->offset = 0;
    }
    chunk = channel->length - channel->offset;
    if (chunk > CHANNEL_CHUNK_LENGTH) chunk = CHANNEL_CHUNK_LENGTH;
    if (bufferSize < chunk + 8) goto done;
    if (channel->offset == 0) flags |= CHANNEL_FLAG_FIRST;
    if (channel->offset + chunk == channel->length) flags |= CHANNEL_FLAG_LAST;
    memcpy(buffer, &channel->length, 4);
    memcpy(buffer + 4, &flags, 4);
    memcpy(buffer + 8, channel->message + channel->offset, chunk);
    channel->offset += chunk;
    *bytesRead = chunk + 8;
    if (flags & CHANNEL_FLAG_LAST) {
        free(channel->message);
        channel->message = NULL;
    }
    result = 1;
done:
    pthread_mutex_unlock(&channel->lock);
    return result;
}

/* The handle itself stays allocated: a poll-timer read may still hold it. */
int WTSVirtualChannelClose(void *handle)
{
    channel_t *channel = handle;
    if (channel == NULL) return 0;
    pthread_mutex_lock(&channel->lock);
    close(channel->fd);
    channel->fd = -1;
    free(channel->message);
    channel->message = NULL;
    pthread_mutex_unlock(&channel->lock);
    return 1;
}
