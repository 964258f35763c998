/* Stand-in for the Spread client library libtspd.dll, built as libtspd.so, which Mono loads for
   "libtspd.dll": the seven calls that src/Spread.vb declares, talking over TCP to the stand-in
   daemon spreadd. The polling thread may poll and receive while another thread sends. */
#include <netdb.h>
#include <poll.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include "wire.h"

#define ACCEPT_SESSION 1
#define ILLEGAL_SPREAD -1
#define COULD_NOT_CONNECT -2
#define REJECT_QUOTA -3
#define CONNECTION_CLOSED -8
#define ILLEGAL_SESSION -11
#define BUFFER_TOO_SHORT -15
#define MAX_PRIVATE_NAME 10
#define MAX_GROUP_NAME 32
#define MAX_SESSIONS 256

/* A mailbox is a session's id; ids are never used twice, so a stale mailbox stays illegal. */
struct session {
    int id, fd, closed, in_use, inited;
    pthread_mutex_t recv_lock, send_lock;
};

static struct session sessions[MAX_SESSIONS];
static int last_id;
static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER;

/* The session of mbox, NULL when that mailbox is not connected; the caller holds table_lock. */
static struct session *find_session(int mbox)
{
    for (int i = 0; i < MAX_SESSIONS && mbox > 0; i++)
        if (sessions[i].id == mbox)
            return &sessions[i];
    return NULL;
}

/* Finds the session of mbox and takes its lock; NULL when that mailbox is not connected. */
static struct session *lock_session(int mbox, int send)
{
    pthread_mutex_lock(&table_lock);
    struct session *s = find_session(mbox);
    pthread_mutex_unlock(&table_lock);
    if (!s)
        return NULL;
    pthread_mutex_lock(send ? &s->send_lock : &s->recv_lock);
    if (s->id == mbox)
        return s;
    pthread_mutex_unlock(send ? &s->send_lock : &s->recv_lock);
    return NULL;
}

static int send_frame(int mbox, int type, int service_type, const char *group, short mess_type,
                      int len, const char *mess)
{
    struct frame f = {type, service_type, len, mess_type};
    struct session *s = lock_session(mbox, 1);
    if (!s)
        return ILLEGAL_SESSION;
    strncpy(f.group, group, MAX_GROUP_NAME);
    int r = s->closed ? -1 : write_all(s->fd, &f, sizeof f);
    if (r == 0 && len > 0)
        r = write_all(s->fd, mess, len);
    if (r < 0)
        s->closed = 1;
    pthread_mutex_unlock(&s->send_lock);
    return r < 0 ? CONNECTION_CLOSED : len;
}

/* spread_name is "port@host" or "port", the host being localhost then. */
int SP_connect(const char *spread_name, const char *private_name, int priority,
               int group_membership, int *mbox, char *private_group)
{
    char port[8], host[256] = "localhost";
    size_t n = strspn(spread_name, "0123456789");
    if (n == 0 || n >= sizeof port || (spread_name[n] && spread_name[n] != '@') ||
        (spread_name[n] == '@' && (!spread_name[n + 1] || strlen(spread_name + n + 1) >= sizeof host)))
        return ILLEGAL_SPREAD;
    memcpy(port, spread_name, n);
    port[n] = 0;
    if (spread_name[n] == '@')
        strcpy(host, spread_name + n + 1);

    struct addrinfo hints = {.ai_family = AF_UNSPEC, .ai_socktype = SOCK_STREAM}, *list, *a;
    if (getaddrinfo(host, port, &hints, &list) != 0)
        return COULD_NOT_CONNECT;
    int fd = -1;
    for (a = list; a && fd < 0; a = a->ai_next) {
        fd = socket(a->ai_family, a->ai_socktype, a->ai_protocol);
        if (fd >= 0 && connect(fd, a->ai_addr, a->ai_addrlen) != 0) {
            close(fd);
            fd = -1;
        }
    }
    freeaddrinfo(list);
    if (fd < 0)
        return COULD_NOT_CONNECT;

    struct frame f = {F_CONNECT};
    strncpy(f.sender, private_name, MAX_PRIVATE_NAME);
    if (write_all(fd, &f, sizeof f) < 0 || read_all(fd, &f, sizeof f) < 0 || f.type != F_ACCEPT) {
        close(fd);
        return COULD_NOT_CONNECT;
    }

    int r = REJECT_QUOTA;
    pthread_mutex_lock(&table_lock);
    for (int i = 0; i < MAX_SESSIONS && r != ACCEPT_SESSION; i++) {
        struct session *s = &sessions[i];
        if (!s->in_use) {
            if (!s->inited) {
                pthread_mutex_init(&s->recv_lock, NULL);
                pthread_mutex_init(&s->send_lock, NULL);
                s->inited = 1;
            }
            s->in_use = 1;
            s->fd = fd;
            s->closed = 0;
            s->id = ++last_id;
            *mbox = s->id;
            f.sender[MAX_GROUP_NAME] = 0;
            strcpy(private_group, f.sender);
            r = ACCEPT_SESSION;
        }
    }
    pthread_mutex_unlock(&table_lock);
    if (r != ACCEPT_SESSION)
        close(fd);
    return r;
}

int SP_join(int mbox, const char *group)
{
    int r = send_frame(mbox, F_JOIN, 0, group, 0, 0, NULL);
    return r < 0 ? r : 0;
}

int SP_leave(int mbox, const char *group)
{
    int r = send_frame(mbox, F_LEAVE, 0, group, 0, 0, NULL);
    return r < 0 ? r : 0;
}

int SP_multicast(int mbox, int service_type, const char *group, short mess_type, int mess_len,
                 const char *mess)
{
    return send_frame(mbox, F_MULTICAST, service_type, group, mess_type, mess_len, mess);
}

/* The bytes waiting, 0 when none. */
int SP_poll(int mbox)
{
    struct session *s = lock_session(mbox, 0);
    if (!s)
        return ILLEGAL_SESSION;
    struct pollfd p = {s->fd, POLLIN};
    int n = 0;
    if (!s->closed && poll(&p, 1, 0) > 0 && (ioctl(s->fd, FIONREAD, &n) != 0 || n == 0))
        s->closed = 1; /* readable with nothing to read: the daemon has gone */
    pthread_mutex_unlock(&s->recv_lock);
    return s->closed ? CONNECTION_CLOSED : n;
}

/* Waits for the next message. sender and groups[0] get MAX_GROUP_NAME bytes each. */
int SP_receive(int mbox, int *service_type, char *sender, int max_groups, int *num_groups,
               char *groups, short *mess_type, int *endian_mismatch, int max_mess_len, char *mess)
{
    struct session *s = lock_session(mbox, 0);
    if (!s)
        return ILLEGAL_SESSION;
    struct frame f;
    char *body = NULL;
    int r = CONNECTION_CLOSED;
    if (!s->closed && read_all(s->fd, &f, sizeof f) == 0 && f.len >= 0 &&
        (body = malloc(f.len + 1)) && read_all(s->fd, body, f.len) == 0) {
        r = f.len > max_mess_len ? BUFFER_TOO_SHORT : f.len;
    } else {
        s->closed = 1;
    }
    pthread_mutex_unlock(&s->recv_lock);
    if (r >= 0) {
        f.sender[MAX_GROUP_NAME - 1] = f.group[MAX_GROUP_NAME - 1] = 0;
        memcpy(sender, f.sender, MAX_GROUP_NAME);
        memcpy(groups, f.group, MAX_GROUP_NAME);
        *num_groups = 1;
        *service_type = f.service_type;
        *mess_type = f.mess_type;
        *endian_mismatch = 0;
        memcpy(mess, body, f.len);
    }
    free(body);
    return r;
}

int SP_disconnect(int mbox)
{
    pthread_mutex_lock(&table_lock);
    struct session *s = find_session(mbox);
    if (s) {
        s->id = 0;
        shutdown(s->fd, SHUT_RDWR); /* wakes a receive that waits on this session */
    }
    pthread_mutex_unlock(&table_lock);
    if (!s)
        return ILLEGAL_SESSION;
    pthread_mutex_lock(&s->recv_lock);
    pthread_mutex_lock(&s->send_lock);
    close(s->fd);
    pthread_mutex_lock(&table_lock);
    s->in_use = 0;
    pthread_mutex_unlock(&table_lock);
    pthread_mutex_unlock(&s->send_lock);
    pthread_mutex_unlock(&s->recv_lock);
    return 0;
}
