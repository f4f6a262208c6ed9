/*
 * Plain stand-in for MEAIAU.dll, the mail server's native IMAP migration engine, which is not
 * available here. It copies no messages: it checks that the remote IMAP server answers and
 * accepts the login (greeting, LOGIN, LOGOUT). Built as a shared library named MEAIAU.dll.
 */
#include <netdb.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <unistd.h>

/* Writes the failure text into the caller's buffer, at most *size characters. */
static int fail(char *message, int *size, const char *text)
{
    int length = (int)strlen(text);
    if (length > *size)
        length = *size;
    memcpy(message, text, length);
    if (length < *size)
        message[length] = '\0';
    *size = length;
    return 0;
}

/* Reads one line without its CRLF; returns its length, or -1 when the connection ends. */
static int read_line(int fd, char *line, int capacity)
{
    int length = 0;
    char c;
    while (recv(fd, &c, 1, 0) == 1) {
        if (c == '\n') {
            if (length > 0 && line[length - 1] == '\r')
                length--;
            line[length] = '\0';
            return length;
        }
        if (length < capacity - 1)
            line[length++] = c;
    }
    line[length] = '\0';
    return -1;
}

/* Appends s to out as an IMAP quoted string. */
static void quote(char *out, size_t capacity, const char *s)
{
    size_t n = strlen(out);
    if (n + 1 < capacity)
        out[n++] = '"';
    for (; *s && n + 3 < capacity; s++) {
        if (*s == '"' || *s == '\\')
            out[n++] = '\\';
        out[n++] = *s;
    }
    out[n++] = '"';
    out[n] = '\0';
}

int MigrateIMAPMailboxWithStatus(const char *host, int port, const char *mailbox, const char *postoffice,
                                 const char *user, const char *password, int use_ssl, char *message,
                                 int *size, int flags)
{
    char text[1200], line[1024], command[1200];
    struct addrinfo hints = {0}, *addresses, *a;
    struct timeval timeout = {30, 0};
    int fd = -1;
    (void)mailbox; (void)postoffice; (void)flags;

    if (use_ssl)
        return fail(message, size, "SSL was asked for, which the IMAP engine stand-in does not speak");

    snprintf(text, sizeof text, "Could not connect to %s:%d", host, port);
    snprintf(line, sizeof line, "%d", port);
    hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(host, line, &hints, &addresses) != 0)
        return fail(message, size, text);
    for (a = addresses; a && fd < 0; a = a->ai_next) {
        fd = socket(a->ai_family, a->ai_socktype, a->ai_protocol);
        if (fd >= 0 && connect(fd, a->ai_addr, a->ai_addrlen) != 0) {
            close(fd);
            fd = -1;
        }
    }
    freeaddrinfo(addresses);
    if (fd < 0)
        return fail(message, size, text);
    setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &timeout, sizeof timeout);

    if (read_line(fd, line, sizeof line) < 0 || strncmp(line, "* OK", 4) != 0) {
        close(fd);
        return fail(message, size, line[0] && strncmp(line, "* OK", 4) ? line : text);
    }

    strcpy(command, "a1 LOGIN ");
    quote(command, sizeof command - 3, user ? user : "");
    strcat(command, " ");
    quote(command, sizeof command - 3, password ? password : "");
    strcat(command, "\r\n");
    send(fd, command, strlen(command), 0);

    while (read_line(fd, line, sizeof line) >= 0) {
        if (strncmp(line, "a1 ", 3) != 0)
            continue;
        if (strncmp(line, "a1 OK", 5) != 0) {
            close(fd);
            return fail(message, size, line);
        }
        send(fd, "a2 LOGOUT\r\n", 11, 0);
        close(fd);
        *size = 0;
        return 1;
    }
    close(fd);
    return fail(message, size, text);
}
