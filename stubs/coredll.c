/* Stand-in for Coredll, Windows CE's system library: only the members DigiPS calls.
 * A named mutex is an exclusive lock on the file /tmp/<name>.mutex, held until the process
 * that took it ends. */
#include <fcntl.h>
#include <stdio.h>
#include <sys/file.h>
#include <stdint.h>

#define ERROR_ALREADY_EXISTS 183

static int last_error;

intptr_t CreateMutex(void *attributes, int initial_owner, const char *name)
{
    char path[4096];
    snprintf(path, sizeof path, "/tmp/%s.mutex", name);
    int fd = open(path, O_RDWR | O_CREAT, 0666);
    if (fd < 0)
        return 0;
    last_error = flock(fd, LOCK_EX | LOCK_NB) == 0 ? 0 : ERROR_ALREADY_EXISTS;
    return fd + 1;
}

int GetLastError(void)
{
    return last_error;
}
