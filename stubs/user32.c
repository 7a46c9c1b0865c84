/* Stand-in for Windows' user32.dll: GetAsyncKeyState for left-ctrl and End, read from the X display's keyboard.
   0x8000 while the key is down, 0 when it is up or there is no display. */
#include <X11/Xlib.h>
#include <X11/keysym.h>

#define VK_END 0x23
#define VK_LCONTROL 0xA2

static Display *display;

unsigned short GetAsyncKeyState(int vKey)
{
    char keys[32];
    KeySym sym = vKey == VK_END ? XK_End : vKey == VK_LCONTROL ? XK_Control_L : NoSymbol;
    KeyCode code;

    if (sym == NoSymbol || (!display && !(display = XOpenDisplay(NULL))))
        return 0;
    code = XKeysymToKeycode(display, sym);
    XQueryKeymap(display, keys);
    return (keys[code / 8] & (1 << (code % 8))) ? 0x8000 : 0;
}
