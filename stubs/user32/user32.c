/* Stand-in for Windows' user32 under Mono: only keybd_event, which the control calls to send
   Tab and Shift+Tab. The key goes to the X display through XTest, so Windows Forms receives it
   as a real key. Build: gcc -shared -fPIC -o libuser32.so user32.c -lX11 -lXtst */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/extensions/XTest.h>

#define KEYEVENTF_KEYUP 2

static Display *display;

void keybd_event(unsigned char vk, unsigned char scan, int flags, int extra)
{
    KeySym sym;
    KeyCode code;

    switch (vk) {
    case 0x09: sym = XK_Tab; break;
    case 0x10: sym = XK_Shift_L; break;
    default: return;
    }
    if (!display && !(display = XOpenDisplay(NULL)))
        return;
    code = XKeysymToKeycode(display, sym);
    /* A key stays down until its key-up, as on Windows. */
    XTestFakeKeyEvent(display, code, !(flags & KEYEVENTF_KEYUP), CurrentTime);
    XFlush(display);
}
