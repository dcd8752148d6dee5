/* Stand-in for the Windows user-interface library (User32.dll): only HideCaret, which QualaVio
 * calls. It writes the call with the window handle it was given to the file that QUALAVIO_STUB_LOG
 * names (standard error when it is unset), and returns non-zero. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

int HideCaret(void *hwnd)
{
    const char *path = getenv("QUALAVIO_STUB_LOG");
    FILE *out = path ? fopen(path, "a") : stderr;
    if (!out) return 0;
    fprintf(out, "HideCaret %lld\n", (long long)(intptr_t)hwnd);
    if (path) fclose(out);
    return 1;
}
