/* Stand-in for the three user32.dll functions that FenetrePrincipale imports, for Linux and
   Mono. PaiementsPro.exe.config maps user32.dll to libuser32stub.so with a <dllmap>.
   GetLastInputInfo asks the X server (XScreenSaver extension) how long no key or mouse input
   has come, and gives that moment on the clock of Mono's Environment.TickCount.
   ReleaseCapture releases the pointer grab of this X connection (the grab Mono takes at a
   click is on Mono's own connection: the form releases it with Control.Capture = False).
   SendMessage with WM_NCLBUTTONDOWN and HTCAPTION (the window drag; under Mono hWnd is an X
   window id) asks the window manager to move the top-level window that holds hWnd from the
   pointer's place, with the EWMH _NET_WM_MOVERESIZE message X desktops use for borderless
   windows; where no window manager runs, nothing moves. Other messages do nothing. */
#include <stdint.h>
#include <time.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

typedef struct { uint32_t cbSize; uint32_t dwTime; } LASTINPUTINFO;

static Display *affichage;

int GetLastInputInfo(LASTINPUTINFO *info)
{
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

int ReleaseCapture(void)
{
    if (!affichage && !(affichage = XOpenDisplay(NULL))) return 0;
    XUngrabPointer(affichage, CurrentTime);
    XFlush(affichage);
    return 1;
}

void *SendMessage(void *hWnd, int msg, void *wParam, void *lParam)
{
    Window fenetre = (Window)hWnd, racine = None, parent, enfant, *enfants;
    unsigned int nombre, boutons;
    int x, y, xFenetre, yFenetre, format;
    unsigned long taille, reste;
    unsigned char *valeur;
    Atom etatWm, type;
    XEvent message = { 0 };
    /* WM_NCLBUTTONDOWN (0xA1) with HTCAPTION (2) */
    if (msg != 0xA1 || (intptr_t)wParam != 2) return 0;
    if (!affichage && !(affichage = XOpenDisplay(NULL))) return 0;
    /* Up to the window the window manager manages (marked WM_STATE), else the one under the root. */
    etatWm = XInternAtom(affichage, "WM_STATE", False);
    while (XQueryTree(affichage, fenetre, &racine, &parent, &enfants, &nombre)) {
        if (enfants) XFree(enfants);
        valeur = NULL;
        XGetWindowProperty(affichage, fenetre, etatWm, 0, 0, False, AnyPropertyType, &type, &format, &taille, &reste, &valeur);
        if (valeur) XFree(valeur);
        if (type != None || parent == racine) break;
        fenetre = parent;
    }
    if (racine == None || !XQueryPointer(affichage, racine, &racine, &enfant, &x, &y, &xFenetre, &yFenetre, &boutons)) return 0;
    message.xclient.type = ClientMessage;
    message.xclient.window = fenetre;
    message.xclient.message_type = XInternAtom(affichage, "_NET_WM_MOVERESIZE", False);
    message.xclient.format = 32;
    message.xclient.data.l[0] = x;
    message.xclient.data.l[1] = y;
    message.xclient.data.l[2] = 8; /* _NET_WM_MOVERESIZE_MOVE */
    message.xclient.data.l[3] = 1; /* button 1 */
    message.xclient.data.l[4] = 1; /* source: an application */
    XSendEvent(affichage, racine, False, SubstructureRedirectMask | SubstructureNotifyMask, &message);
    XFlush(affichage);
    return 0;
}
