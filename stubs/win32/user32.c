/* Stand-in for the user32.dll calls that IXRORIO.Controls makes (Api32), for Mono on Linux.
 * mouse_event moves and clicks the X pointer of the display in $DISPLAY through XTest.
 * SendMessageW answers 0: Mono's controls have no Win32 window behind them. */
#include <stdint.h>
#include <X11/Xlib.h>
#include <X11/extensions/XTest.h>

#define MOUSEEVENTF_MOVE 0x1
#define MOUSEEVENTF_LEFTDOWN 0x2
#define MOUSEEVENTF_LEFTUP 0x4
#define MOUSEEVENTF_RIGHTDOWN 0x8
#define MOUSEEVENTF_RIGHTUP 0x10
#define MOUSEEVENTF_ABSOLUTE 0x8000

void mouse_event(int32_t flags, int32_t dx, int32_t dy, int32_t data, intptr_t extra)
{
    Display *d = XOpenDisplay(NULL);
    if (!d)
        return;
    if (flags & MOUSEEVENTF_MOVE) {
        if (flags & MOUSEEVENTF_ABSOLUTE) {
            /* Absolute moves come on a 0 to 65535 scale across the screen. */
            Screen *s = DefaultScreenOfDisplay(d);
            XTestFakeMotionEvent(d, -1, (int)((int64_t)dx * WidthOfScreen(s) / 65536),
                                 (int)((int64_t)dy * HeightOfScreen(s) / 65536), CurrentTime);
        } else {
            XTestFakeRelativeMotionEvent(d, dx, dy, CurrentTime);
        }
    }
    if (flags & MOUSEEVENTF_LEFTDOWN) XTestFakeButtonEvent(d, 1, True, CurrentTime);
    if (flags & MOUSEEVENTF_LEFTUP) XTestFakeButtonEvent(d, 1, False, CurrentTime);
    if (flags & MOUSEEVENTF_RIGHTDOWN) XTestFakeButtonEvent(d, 3, True, CurrentTime);
    if (flags & MOUSEEVENTF_RIGHTUP) XTestFakeButtonEvent(d, 3, False, CurrentTime);
    XSync(d, False);
    XCloseDisplay(d);
}

intptr_t SendMessageW(intptr_t hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam)
{
    return 0;
}
