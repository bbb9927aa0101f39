/* Stand-in for the one Windows kernel32 call V4NET makes, IsBadReadPtr, on Linux: it tells whether
   any of the ucb bytes at lp can't be read. The bytes are written into a pipe, and the system answers
   EFAULT for memory the process can't read, without a fault. */
#include <unistd.h>

int IsBadReadPtr(const void *lp, unsigned long ucb)
{
    const char *p = lp;
    char buf[4096];
    int fd[2], bad = 0;
    if (ucb == 0) return 0;
    if (pipe(fd) != 0) return 1;
    while (ucb > 0 && !bad) {
        unsigned long n = ucb < sizeof buf ? ucb : sizeof buf;
        if (write(fd[1], p, n) != (ssize_t)n) bad = 1;
        else if (read(fd[0], buf, n) < 0) bad = 1;
        p += n;
        ucb -= n;
    }
    close(fd[0]);
    close(fd[1]);
    return bad;
}
