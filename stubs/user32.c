/* Stand-in for Windows' user32.dll: GetAsyncKeyState for End and left-ctrl, read from the X display's keyboard.
   0x8000 while the key is down, and as on Windows the low bit (1) when it was pressed since the last call, so that a short
   press is not missed; 0 when there is no display. A thread watches the keyboard each millisecond until the process ends;
   the library is linked with -z nodelete, so that Mono's unloading at exit does not pull the code from under that thread. */
#include <pthread.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>

#define VK_END 0x23
#define VK_LCONTROL 0xA2

static unsigned short state[2]; /* End, left-ctrl */

static void *watch(void *display)
{
    KeyCode codes[2] = { XKeysymToKeycode(display, XK_End), XKeysymToKeycode(display, XK_Control_L) };
    char keys[32];
    int i;

    for (;;) {
        XQueryKeymap(display, keys);
        for (i = 0; i < 2; i++) {
            if (keys[codes[i] / 8] & (1 << (codes[i] % 8)))
                __sync_fetch_and_or(&state[i], 0x8001);
            else
                __sync_fetch_and_and(&state[i], 1);
        }
        usleep(1000);
    }
    return NULL;
}

unsigned short GetAsyncKeyState(int vKey)
{
    static Display *display;
    static pthread_t thread;
    int i = vKey == VK_END ? 0 : vKey == VK_LCONTROL ? 1 : -1;

    if (!display && (display = XOpenDisplay(NULL)))
        pthread_create(&thread, NULL, watch, display);
    if (i < 0 || !display)
        return 0;
    return __sync_fetch_and_and(&state[i], 0x8000);
}
