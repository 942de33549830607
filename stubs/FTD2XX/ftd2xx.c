/* Replacement for the USB driver DLL FTD2XX.DLL, which cannot be had here. It offers only the
 * functions USB.vb calls. Its devices are listed in the environment variable FTD2XX_DEVICES as
 * "locationId=port,locationId=port"; opening one connects to 127.0.0.1:port, where an instrument
 * stand-in listens, so every read and write moves real bytes. Handles are 32-bit table indexes. */
#include <arpa/inet.h>
#include <netinet/in.h>
#include <poll.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_IO_ERROR 4
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_PURGE_RX 1
#define MAX_DEVICES 16

static struct { int socket; int read_timeout; } handles[MAX_DEVICES + 1];

/* Fills the location ids and ports from FTD2XX_DEVICES; returns how many there are. */
static int list(int *locations, int *ports)
{
    const char *text = getenv("FTD2XX_DEVICES");
    int count = 0;
    while (text && *text && count < MAX_DEVICES) {
        char *end;
        locations[count] = (int)strtol(text, &end, 10);
        if (*end != '=') break;
        ports[count++] = (int)strtol(end + 1, &end, 10);
        text = (*end == ',') ? end + 1 : end;
    }
    return count;
}

/* Two forms: the count into *arg1 (FT_LIST_NUMBER_ONLY), or the location ids into the array
 * arg1. arg2 is the caller's string buffer and is never written. */
int FT_ListDevices(void *arg1, void *arg2, unsigned int flags)
{
    int locations[MAX_DEVICES], ports[MAX_DEVICES];
    int count = list(locations, ports);
    (void)arg2;
    if (flags & FT_LIST_NUMBER_ONLY)
        *(int *)arg1 = count;
    else
        memcpy(arg1, locations, count * sizeof(int));
    return FT_OK;
}

int FT_OpenEx(int location, int flags, int *handle)
{
    int locations[MAX_DEVICES], ports[MAX_DEVICES];
    int count = list(locations, ports);
    (void)flags;
    for (int i = 0; i < count; i++) {
        if (locations[i] != location) continue;
        for (int h = 1; h <= MAX_DEVICES; h++) {
            if (handles[h].socket) continue;
            struct sockaddr_in address = { .sin_family = AF_INET, .sin_port = htons(ports[i]) };
            address.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
            int s = socket(AF_INET, SOCK_STREAM, 0);
            if (s < 0) return FT_IO_ERROR;
            if (connect(s, (struct sockaddr *)&address, sizeof address) != 0) {
                close(s);
                return FT_DEVICE_NOT_FOUND;
            }
            handles[h].socket = s;
            handles[h].read_timeout = 300;
            *handle = h;
            return FT_OK;
        }
        return FT_IO_ERROR;
    }
    return FT_DEVICE_NOT_FOUND;
}

static int valid(int h) { return h > 0 && h <= MAX_DEVICES && handles[h].socket; }

int FT_Close(int h)
{
    if (!valid(h)) return FT_INVALID_HANDLE;
    close(handles[h].socket);
    handles[h].socket = 0;
    return FT_OK;
}

int FT_Write(int h, const unsigned char *buffer, int size, int *written)
{
    if (!valid(h)) return FT_INVALID_HANDLE;
    int n = (int)send(handles[h].socket, buffer, size, MSG_NOSIGNAL);
    *written = n < 0 ? 0 : n;
    return n < 0 ? FT_IO_ERROR : FT_OK;
}

/* Waits up to the read timeout for the bytes asked for; reports how many came. */
int FT_Read(int h, unsigned char *buffer, int size, int *count)
{
    if (!valid(h)) return FT_INVALID_HANDLE;
    int got = 0;
    struct pollfd p = { .fd = handles[h].socket, .events = POLLIN };
    while (got < size && poll(&p, 1, handles[h].read_timeout) > 0) {
        int n = (int)recv(handles[h].socket, buffer + got, size - got, 0);
        if (n <= 0) break;
        got += n;
    }
    *count = got;
    return FT_OK;
}

int FT_Purge(int h, int mask)
{
    if (!valid(h)) return FT_INVALID_HANDLE;
    unsigned char scrap[256];
    if (mask & FT_PURGE_RX)
        while (recv(handles[h].socket, scrap, sizeof scrap, MSG_DONTWAIT) > 0) {}
    return FT_OK;
}

int FT_SetTimeouts(int h, int read_timeout, int write_timeout)
{
    (void)write_timeout;
    if (!valid(h)) return FT_INVALID_HANDLE;
    handles[h].read_timeout = read_timeout;
    return FT_OK;
}

int FT_SetBaudRate(int h, int rate) { (void)rate; return valid(h) ? FT_OK : FT_INVALID_HANDLE; }

int FT_SetDataCharacteristics(int h, unsigned char bits, unsigned char stop, unsigned char parity)
{
    (void)bits; (void)stop; (void)parity;
    return valid(h) ? FT_OK : FT_INVALID_HANDLE;
}

int FT_Reload(int vid, int pid) { (void)vid; (void)pid; return FT_OK; }
