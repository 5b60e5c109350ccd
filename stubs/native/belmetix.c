/*
 * Stand-in for the user32 and kernel32 entry points that 002_BelmeTix calls (RTFBox.vb, UData.vb,
 * RunningPlatform.vb) and that Mono on Linux cannot load. Mapped entry by entry (<dllentry>,
 * names with a bt_ prefix) in BelmeTix.exe.config (002's app.config). There is no Win32 window
 * behind Mono's controls: the scroll bar calls find no scroll information and move nothing,
 * messages are not delivered (the controls keep painting as they do), no library is loaded and
 * the process is not a 32-bit one under WOW64.
 */
#include <stdint.h>

int32_t bt_GetScrollInfo(void *hwnd, int32_t bar, void *info) { return 0; }
int32_t bt_SetScrollInfo(void *hwnd, int32_t bar, void *info, int32_t redraw) { return 0; }
int32_t bt_GetScrollPos(void *hwnd, int32_t bar) { return 0; }
int32_t bt_SetScrollPos(void *hwnd, int32_t bar, int32_t pos, int32_t redraw) { return 0; }
void *bt_SendMessage(void *hwnd, uint32_t msg, void *wparam, void *lparam) { return 0; }
void *bt_LoadLibrary(const void *name) { return 0; }
int32_t bt_IsWow64Process(void *process, int32_t *wow64) { if (wow64) *wow64 = 0; return 1; }
