/*
 * Stand-in for Windows's user32.dll, for running the viewer under Mono off Windows.
 * Windows's window manager is the host there and is not rebuilt here: these are just the three
 * entry points the program calls. Each answers as the call's success would and moves nothing.
 * The build compiles it into the output folder as libuser32.dll.so, where Mono finds it.
 */
#include <stdint.h>

int ReleaseCapture(void)
{
    return 1;
}

intptr_t SendMessage(void *handle, int message, intptr_t wParam, intptr_t lParam)
{
    return 0;
}

int ShowScrollBar(void *handle, int bar, int show)
{
    return 1;
}
