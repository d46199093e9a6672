/*
 * Stand-in for user32.dll (built as libuser32.so, which Mono probes first).
 * Only the three calls the program makes: they do nothing and answer success.
 */
#include <stdint.h>

intptr_t SendMessage(void *hWnd, int msg, intptr_t wParam, intptr_t lParam) { return 0; }

int LockWindowUpdate(void *hWndLock) { return 1; }

int HideCaret(void *hWnd) { return 1; }
