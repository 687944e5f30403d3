/* Stand-in for the Windows user32 DLL, which is not on this machine. Mono's controls are not
 * Win32 windows: SendMessage has no window to send to and answers 0, and GetWindowLong finds no
 * style bits set, so a list view reads as showing no vertical scroll bar. */
#include <stdint.h>

intptr_t SendMessage(void *window, int message, intptr_t wparam, intptr_t lparam)
{
    return 0;
}

int GetWindowLong(void *window, int index)
{
    return 0;
}
