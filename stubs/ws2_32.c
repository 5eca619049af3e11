/* Stand-in for Windows' ws2_32.dll, which Linux lacks: the two calls TCP.vb makes, select and
 * WSAGetLastError, over poll(). The build compiles it to libws2_32.dll.so, the name .NET loads
 * for "ws2_32.dll" on Linux. Socket handles on Linux are file descriptors. */
#include <errno.h>
#include <poll.h>
#include <stdint.h>

static __thread int last_error;

/* readfds: a count, then that many handles; timeout: seconds, microseconds. Waits until a handle
 * is readable (data, end of stream or error) or the time is out, then rewrites readfds to the
 * count of ready handles followed by those handles. Returns that count, -1 on error. */
int select(int nfds, int32_t *readfds, void *writefds, void *exceptfds, const int32_t *timeout)
{
    int count = readfds[0], ready = 0, i;
    struct pollfd fds[count > 0 ? count : 1];
    (void)nfds; (void)writefds; (void)exceptfds;
    for (i = 0; i < count; i++) {
        fds[i].fd = readfds[i + 1];
        fds[i].events = POLLIN;
        fds[i].revents = 0;
    }
    if (poll(fds, count, timeout ? timeout[0] * 1000 + timeout[1] / 1000 : -1) < 0) {
        last_error = errno;
        return -1;
    }
    for (i = 0; i < count; i++)
        if (fds[i].revents & (POLLIN | POLLHUP | POLLERR))
            readfds[++ready] = fds[i].fd;
    readfds[0] = ready;
    return ready;
}

/* The errno of the last call that failed on this thread */
int WSAGetLastError(void)
{
    return last_error;
}
