/* Stand-in for Serial.dll, the device's native serial library: only the members DigiPS calls.
 * Port "COMn:" is the file COMn in the folder named by DIGIPS_SERIAL_DIR (the current folder
 * when unset); what a receiver appends to that file is what the port delivers. */
#include <fcntl.h>
#include <stdio.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

intptr_t SerialOpen(const char *port, int baud_rate, const char *parity, unsigned char byte_size,
                    const char *stop_bits)
{
    const char *dir = getenv("DIGIPS_SERIAL_DIR");
    char path[4096];
    snprintf(path, sizeof path, "%s/%.*s", dir ? dir : ".", (int)strcspn(port, ":"), port);
    int fd = open(path, O_RDONLY);
    return fd < 0 ? 0 : fd + 1;
}

/* Returns at once what arrived since the last read, 0 when nothing did. */
int SerialRead2(intptr_t handle, unsigned char *buffer, int size)
{
    ssize_t n = read((int)handle - 1, buffer, size);
    return n < 0 ? 0 : (int)n;
}

void SerialClose(intptr_t handle)
{
    close((int)handle - 1);
}
