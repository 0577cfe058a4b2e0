/*
 * Stand-in for IEEE_32M.DLL, the IEEE-488 board driver that Module1.vb declares. No board can be
 * had here: the device at primary address N is reached over TCP at 127.0.0.1, port
 * DEVICELIB_GPIB_PORTBASIS + N. A message is one line ended by a line feed (standing in for EOI).
 * As on the bus, a device talks only when addressed to: a read sends the request line "++read eoi",
 * the device answers it with the reply to its last command, and a new command discards an unread reply.
 * Only the five functions that cls_gpib calls; DeviceLib.dll.config maps the DLL's names to these.
 * The stand-in has one board, number 0.
 */
#include <arpa/inet.h>
#include <netinet/in.h>
#include <poll.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

#define ADRESSEN 31
#define TIMEOUT_MS 3000

static int board = -1;
static int verbindung[ADRESSEN];

static void trennen(int addr)
{
    if (verbindung[addr] > 0)
        close(verbindung[addr]);
    verbindung[addr] = 0;
}

/* The connection to a device is made on first use and kept until an error; -1 when it cannot be
 * made. */
static int geraet(int addr)
{
    const char *basis = getenv("DEVICELIB_GPIB_PORTBASIS");
    if (addr < 0 || addr >= ADRESSEN || basis == NULL)
        return -1;
    if (verbindung[addr] > 0)
        return verbindung[addr];
    struct sockaddr_in ziel = {0};
    ziel.sin_family = AF_INET;
    ziel.sin_port = htons((unsigned short)(atoi(basis) + addr));
    ziel.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    int fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0)
        return -1;
    if (connect(fd, (struct sockaddr *)&ziel, sizeof ziel) != 0) {
        close(fd);
        return -1;
    }
    verbindung[addr] = fd;
    return fd;
}

static int bereit(int fd, int ms)
{
    struct pollfd p = {fd, POLLIN, 0};
    return poll(&p, 1, ms) > 0;
}

void ieee_boardselect(int bd) { board = bd; }

int ieee_board_present(void) { return board == 0; }

void ieee_initialize(int addr, int level)
{
    (void)addr;
    (void)level;
    for (int i = 0; i < ADRESSEN; i++)
        trennen(i);
}

/* status 0 is success. */
void ieee_send(int addr, const char *s, int slen, int *status)
{
    int fd = geraet(addr);
    *status = 8;
    if (fd < 0)
        return;
    size_t n = slen < 0 ? strlen(s) : (size_t)slen;
    if (send(fd, s, n, MSG_NOSIGNAL) == (ssize_t)n && send(fd, "\n", 1, MSG_NOSIGNAL) == 1)
        *status = 0;
    else
        trennen(addr);
}

/* Asks the device for its reply and writes it into r (at most maxlen characters) and its length
 * into slen. */
void ieee_enter(char *r, int maxlen, int *slen, int addr, int *status)
{
    int fd = geraet(addr);
    char c;
    int n = 0;
    *slen = 0;
    *status = 8;
    if (fd < 0)
        return;
    if (send(fd, "++read eoi\n", 11, MSG_NOSIGNAL) != 11) {
        trennen(addr);
        return;
    }
    for (;;) {
        if (!bereit(fd, TIMEOUT_MS) || read(fd, &c, 1) != 1) {
            trennen(addr);
            return;
        }
        if (c == '\n')
            break;
        if (n < maxlen)
            r[n++] = c;
    }
    *slen = n;
    *status = 0;
}
