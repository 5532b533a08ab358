/*
 * Stand-in for user32.dll (a Windows host OS piece) so the identity agent runs under Mono on X11.
 * Only the calls the agent makes: SetWinEventHook/UnhookWinEvent (a handle, the hook never calls
 * back), SendMessage (no Windows windows to send to, so it answers 0), SetForegroundWindow,
 * GetSystemMetrics (SM_CXSMICON is 16) and GetLastInputInfo from the X server's idle time
 * (XScreenSaver extension), so idle logoff follows real input on the display.
 */
#include <stdint.h>
#include <time.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

#define SM_CXSMICON 49

typedef struct { uint32_t cbSize; uint32_t dwTime; } LASTINPUTINFO;

static intptr_t next_hook = 0;

intptr_t SetWinEventHook(uint32_t eventMin, uint32_t eventMax, void *hmod, void *proc,
                         uint32_t idProcess, uint32_t idThread, uint32_t flags)
{
    return __sync_add_and_fetch(&next_hook, 1);
}

int UnhookWinEvent(intptr_t hook)
{
    return hook != 0;
}

intptr_t SendMessage(intptr_t window, uint32_t message, intptr_t wParam, intptr_t lParam)
{
    return 0;
}

int SetForegroundWindow(intptr_t window)
{
    return window != 0;
}

int GetSystemMetrics(int index)
{
    return index == SM_CXSMICON ? 16 : 0;
}

/* dwTime is the tick count (ms, the clock Environment.TickCount reads) of the last input. */
int GetLastInputInfo(LASTINPUTINFO *info)
{
    static Display *display = NULL;
    static int has_extension = 0;
    int event_base, error_base;
    XScreenSaverInfo *saver;
    struct timespec now;

    if (info == NULL || info->cbSize != sizeof(LASTINPUTINFO))
        return 0;
    if (display == NULL) {
        display = XOpenDisplay(NULL);
        if (display == NULL)
            return 0;
        has_extension = XScreenSaverQueryExtension(display, &event_base, &error_base);
    }
    if (!has_extension)
        return 0;
    saver = XScreenSaverAllocInfo();
    if (saver == NULL)
        return 0;
    if (!XScreenSaverQueryInfo(display, DefaultRootWindow(display), saver)) {
        XFree(saver);
        return 0;
    }
    clock_gettime(CLOCK_MONOTONIC, &now);
    info->dwTime = (uint32_t)((uint64_t)now.tv_sec * 1000 + now.tv_nsec / 1000000 - saver->idle);
    XFree(saver);
    return 1;
}
