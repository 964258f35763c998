/* Stand-in for the Spread daemon: spreadd [port], port 4803 by default, listening on 127.0.0.1
   only. It keeps each connection's private name and groups, delivers each multicast to every
   connection that has joined its group, in the order sent, and prints a line for each connect,
   join, leave, multicast and disconnect. */
#include <arpa/inet.h>
#include <poll.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include "wire.h"

#define MAX_CLIENTS 64
#define MAX_JOINS 16

struct client {
    int fd;
    char name[WIRE_NAME]; /* private group, "" until connected */
    char groups[MAX_JOINS][WIRE_NAME];
};

static struct client clients[MAX_CLIENTS];
static int nclients;

static char *joined(struct client *c, const char *group)
{
    for (int i = 0; i < MAX_JOINS; i++)
        if (strcmp(c->groups[i], group) == 0)
            return c->groups[i];
    return NULL;
}

static void drop(int i)
{
    if (clients[i].name[0])
        printf("disconnect %s\n", clients[i].name);
    close(clients[i].fd);
    clients[i] = clients[--nclients];
}

/* Handles one frame from client i; -1 when that connection has failed. */
static int serve(int i)
{
    struct client *c = &clients[i];
    struct frame f;
    char *mess = NULL;
    if (read_all(c->fd, &f, sizeof f) < 0 || f.len < 0 || !(mess = malloc(f.len + 1)) ||
        read_all(c->fd, mess, f.len) < 0) {
        free(mess);
        return -1;
    }
    f.sender[WIRE_NAME - 1] = 0;
    f.group[WIRE_NAME - 2] = 0;
    char *slot;
    switch (f.type) {
    case F_CONNECT:
        snprintf(c->name, WIRE_NAME, "#%s#localhost", f.sender);
        printf("connect %s\n", c->name);
        memset(&f, 0, sizeof f);
        f.type = F_ACCEPT;
        strcpy(f.sender, c->name);
        write_all(c->fd, &f, sizeof f);
        break;
    case F_JOIN:
        if (!joined(c, f.group) && (slot = joined(c, "")))
            strcpy(slot, f.group);
        printf("join %s %s\n", c->name, f.group);
        break;
    case F_LEAVE:
        if ((slot = joined(c, f.group)))
            slot[0] = 0;
        printf("leave %s %s\n", c->name, f.group);
        break;
    case F_MULTICAST:
        printf("multicast %s -> %s, %d bytes\n", c->name, f.group, f.len);
        strcpy(f.sender, c->name);
        for (int k = 0; k < nclients; k++)
            if (f.group[0] && joined(&clients[k], f.group) &&
                (write_all(clients[k].fd, &f, sizeof f) < 0 ||
                 write_all(clients[k].fd, mess, f.len) < 0))
                shutdown(clients[k].fd, SHUT_RDWR); /* dropped when poll sees it */
        break;
    }
    free(mess);
    return 0;
}

int main(int argc, char **argv)
{
    int port = argc > 1 ? atoi(argv[1]) : 4803, one = 1;
    struct sockaddr_in addr = {.sin_family = AF_INET, .sin_port = htons(port)};
    addr.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    int listener = socket(AF_INET, SOCK_STREAM, 0);
    setsockopt(listener, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
    if (bind(listener, (struct sockaddr *)&addr, sizeof addr) < 0 || listen(listener, 16) < 0) {
        perror("spreadd");
        return 1;
    }
    setvbuf(stdout, NULL, _IOLBF, 0);
    printf("spreadd listening on 127.0.0.1:%d\n", port);

    for (;;) {
        struct pollfd p[MAX_CLIENTS + 1] = {{listener, POLLIN}};
        int n = nclients;
        for (int i = 0; i < n; i++)
            p[i + 1] = (struct pollfd){clients[i].fd, POLLIN};
        if (poll(p, n + 1, -1) < 0)
            continue;
        /* Backwards, so that dropping a client moves only one already served. */
        for (int i = n - 1; i >= 0; i--)
            if (p[i + 1].revents && serve(i) < 0)
                drop(i);
        if (p[0].revents) {
            int fd = accept(listener, NULL, NULL);
            if (fd >= 0 && nclients < MAX_CLIENTS)
                clients[nclients++] = (struct client){fd};
            else if (fd >= 0)
                close(fd);
        }
    }
}
