/* Stand-in for Windows' user32.dll, of which the emulator calls SendMessageW alone (the report's
 * up/down buttons send WM_VSCROLL). Built as libuser32.so, where Mono looks for "user32.dll";
 * the launcher hands in the handler that does the work on the window. */
#include <stdint.h>

typedef int (*send_message_t)(intptr_t hWnd, int msg, int wParam, int lParam);
static send_message_t handler;

void SetSendMessageHandler(send_message_t h)
{
    handler = h;
}

int SendMessageW(intptr_t hWnd, int msg, int wParam, int lParam)
{
    return handler ? handler(hWnd, msg, wParam, lParam) : 0;
}
