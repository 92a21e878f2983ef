/* Stand-in for the three user32.dll functions that FenetrePrincipale imports, for Linux and
   Mono. PaiementsPro.exe.config maps user32.dll to libuser32stub.so with a <dllmap>.
   GetLastInputInfo asks the X server (XScreenSaver extension) how long no key or mouse input
   has come, and gives that moment on the clock of Mono's Environment.TickCount.
   ReleaseCapture and SendMessage (the window drag) are the window manager's work: they do
   nothing here. */
#include <stdint.h>
#include <time.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

typedef struct { uint32_t cbSize; uint32_t dwTime; } LASTINPUTINFO;

int GetLastInputInfo(LASTINPUTINFO *info)
{
    static Display *affichage;
    static XScreenSaverInfo *etat;
    struct timespec ts;
    if (!affichage && !(affichage = XOpenDisplay(NULL))) return 0;
    if (!etat && !(etat = XScreenSaverAllocInfo())) return 0;
    if (!XScreenSaverQueryInfo(affichage, DefaultRootWindow(affichage), etat)) return 0;
    /* Mono's Environment.TickCount reads CLOCK_MONOTONIC_COARSE in milliseconds; the same
       clock keeps "now - last input" from going below zero. */
    clock_gettime(CLOCK_MONOTONIC_COARSE, &ts);
    info->dwTime = (uint32_t)((uint64_t)ts.tv_sec * 1000 + ts.tv_nsec / 1000000 - etat->idle);
    return 1;
}

int ReleaseCapture(void) { return 1; }

void *SendMessage(void *hWnd, int msg, void *wParam, void *lParam) { return 0; }
