/* Stands in for the Windows DLL User32.dll, which isn't here: Mono finds this library, built as
   libUser32.so beside the program, for Form1's DllImport("User32.dll"). GetAsyncKeyState answers
   from the X server's keyboard, for Escape (VK_ESCAPE, the one key the game asks for) alone. */
#include <X11/Xlib.h>
#include <X11/keysym.h>

int GetAsyncKeyState(int vk)
{
    static Display *display;
    char keys[32];
    KeyCode code;

    if (vk != 0x1B || (!display && !(display = XOpenDisplay(NULL))))
        return 0;
    code = XKeysymToKeycode(display, XK_Escape);
    XQueryKeymap(display, keys);
    return keys[code / 8] & (1 << (code % 8)) ? 0x8000 : 0;
}
