/* Stand-in for the Windows DLL functions the project declares (user32: SetWindowLongA,
   SetForegroundWindow, GetWindowRect; hhctrl.ocx: HtmlHelpA). Mono loads only native libraries
   for Declare, so this small library answers them. There is no Win32 window manager here, so each
   returns what its callers treat as "not done": a dialog stays unowned, no window is raised, a
   failed GetWindowRect leaves a dialog at its default place, no help window opens. */
#include <stdint.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

int64_t SetWindowLongA(int32_t hwnd, int32_t index, int32_t value) { (void)hwnd; (void)index; (void)value; return 0; }
int64_t SetForegroundWindow(int64_t hwnd) { (void)hwnd; return 0; }
int32_t GetWindowRect(int32_t hwnd, RECT *rect) { (void)hwnd; (void)rect; return 0; }
int32_t HtmlHelpA(int32_t hwnd, const char *file, int32_t command, const char *data) { (void)hwnd; (void)file; (void)command; (void)data; return 0; }
