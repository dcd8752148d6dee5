/* Stand-in for the Windows multimedia library (winmm.dll), which has no MIDI device here.
 * Only the three functions that QualaVio calls. Each short message is written as its status and
 * data bytes in hex, one message a line, to the file that QUALAVIO_STUB_LOG names (standard error
 * when it is unset), so that a run or a test can read what the program sent. */
#include <stdio.h>
#include <stdlib.h>

int midiOutOpen(int *handle, int device, int callback, int instance, int flags)
{
    *handle = 1;
    return 0;
}

int midiOutShortMsg(int handle, int msg)
{
    const char *path = getenv("QUALAVIO_STUB_LOG");
    FILE *out = path ? fopen(path, "a") : stderr;
    if (!out) return 1;
    fprintf(out, "%02X %02X %02X\n", msg & 0xFF, (msg >> 8) & 0xFF, (msg >> 16) & 0xFF);
    if (path) fclose(out);
    return 0;
}

int midiOutClose(int handle)
{
    return 0;
}
