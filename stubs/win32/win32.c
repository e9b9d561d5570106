/*
 * Stand-in for the Windows DLL functions (winmm.dll, kernel32, user32) that Form1 declares and
 * that run under Mono. Windows DLLs are not to be had here, and only native code answers a
 * Declare, so this small library takes their place; the dllmap in src/App.config points the
 * three DLL names at it. Keys are read from and sent to the X server through Xlib and XTest.
 */
#define _POSIX_C_SOURCE 199309L
#include <sched.h>
#include <stdint.h>
#include <time.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/extensions/XTest.h>

/* winmm.dll: milliseconds from a steady clock, wrapping as a DWORD does. */
int timeGetTime(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int)(uint32_t)((uint64_t)now.tv_sec * 1000 + now.tv_nsec / 1000000);
}

int timeBeginPeriod(int period) { (void)period; return 0; }
int timeEndPeriod(int period) { (void)period; return 0; }

/* kernel32: 0 gives up the rest of the time slice. */
void Sleep(int milliseconds)
{
    struct timespec span = { milliseconds / 1000, (long)(milliseconds % 1000) * 1000000 };
    if (milliseconds == 0)
        sched_yield();
    else
        nanosleep(&span, NULL);
}

static Display *display(void)
{
    static Display *opened;
    if (!opened)
        opened = XOpenDisplay(NULL);
    return opened;
}

/* The keys of the virtual-key codes that Form1 names, left and right where there are two. */
static void keysyms(int vk, KeySym found[2])
{
    found[0] = found[1] = NoSymbol;
    switch (vk) {
    case 17: found[0] = XK_Control_L; found[1] = XK_Control_R; break;
    case 18: found[0] = XK_Alt_L; found[1] = XK_Alt_R; break;
    case 0x6C: found[0] = XK_KP_Separator; break;
    }
}

/* user32: the high bit is set while the key is down now. */
int GetAsyncKeyState(int vk)
{
    Display *d = display();
    KeySym syms[2];
    char keys[32];
    int i;
    if (!d)
        return 0;
    keysyms(vk, syms);
    XQueryKeymap(d, keys);
    for (i = 0; i < 2; i++) {
        KeyCode code = syms[i] == NoSymbol ? 0 : XKeysymToKeycode(d, syms[i]);
        if (code && (keys[code / 8] & (1 << (code % 8))))
            return 0x8000;
    }
    return 0;
}

/* user32: presses the key, or releases it with KEYEVENTF_KEYUP (2). */
void keybd_event(unsigned char vk, unsigned char scan, unsigned int flags, uintptr_t extra)
{
    Display *d = display();
    KeySym syms[2];
    KeyCode code;
    (void)scan;
    (void)extra;
    if (!d)
        return;
    keysyms(vk, syms);
    code = syms[0] == NoSymbol ? 0 : XKeysymToKeycode(d, syms[0]);
    if (!code)
        return;
    XTestFakeKeyEvent(d, code, !(flags & 2), CurrentTime);
    XFlush(d);
}
