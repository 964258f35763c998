/* Stand-in for the Spread wire protocol: the frame that the stand-in client library (libtspd.c)
   and the stand-in daemon (spreadd.c) exchange over TCP on this machine. Each frame is this
   header, in the machine's own byte order, followed by len bytes of message. */
#include <unistd.h>

#define WIRE_NAME 33 /* MAX_GROUP_NAME (32) and the terminating NUL */

enum { F_CONNECT = 'C', F_ACCEPT = 'A', F_JOIN = 'J', F_LEAVE = 'L', F_MULTICAST = 'M' };

struct frame {
    int type, service_type, len;
    short mess_type;
    char sender[WIRE_NAME]; /* private name (connect), private group (accept, multicast) */
    char group[WIRE_NAME];  /* joined, left or addressed group */
};

/* Reads or writes exactly n bytes; 0 on success, -1 when the connection fails or closes. */
static int read_all(int fd, void *buf, size_t n)
{
    for (char *p = buf; n > 0;) {
        ssize_t k = read(fd, p, n);
        if (k <= 0)
            return -1;
        p += k;
        n -= k;
    }
    return 0;
}

static int write_all(int fd, const void *buf, size_t n)
{
    for (const char *p = buf; n > 0;) {
        ssize_t k = send(fd, p, n, MSG_NOSIGNAL);
        if (k <= 0)
            return -1;
        p += k;
        n -= k;
    }
    return 0;
}
