/*
 * Stand-in for user32.dll (Windows), built into bin/libuser32.so, where Mono resolves "user32".
 * Only the functions that the parts call:
 *   IsWindow, SendMessageA  (IQ_ProductUpdate's AppMain: one copy of the updater closes the other)
 *   LoadKeyboardLayout      (Go9ManualAddIme's Program: SetGoingQuickKey)
 *
 * Windows here are Mono Windows Forms windows on the X server named by DISPLAY; a window's handle
 * (Form.Handle) is its X window id. Mono's X11 driver turns a ClientMessage of its atom
 * _SWF_PostMessageAtom, whose four longs are the handle, the message, wParam and lParam, into a
 * call of that window's WndProc.
 * Keyboard layouts are the keys HKLM\SYSTEM\CurrentControlSet\Control\Keyboard Layouts\<KLID> of
 * Mono's registry: folders (named in lower case) under $MONO_REGISTRY_PATH/LocalMachine, by
 * default /etc/mono/registry/LocalMachine.
 */
#include <ctype.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/stat.h>
#include <X11/Xlib.h>

static Display *display;
static Display *failed_display;
static XErrorHandler previous_handler;
static pthread_mutex_t x_lock = PTHREAD_MUTEX_INITIALIZER;

/* Notes an error on this library's connection; other connections' errors go on to their handler. */
static int on_error(Display *d, XErrorEvent *e)
{
    if (d == display) failed_display = d;
    else if (previous_handler) return previous_handler(d, e);
    return 0;
}

/* Runs a request on the X server and returns 1 when it raised no error (0 without a display). */
static int x_request(int (*request)(Display *, Window, void *), Window w, void *arg)
{
    int ok;
    pthread_mutex_lock(&x_lock);
    if (!display) display = XOpenDisplay(NULL);
    if (!display) { pthread_mutex_unlock(&x_lock); return 0; }
    failed_display = NULL;
    previous_handler = XSetErrorHandler(on_error);
    ok = request(display, w, arg);
    XSync(display, False);
    XSetErrorHandler(previous_handler);
    ok = ok && !failed_display;
    pthread_mutex_unlock(&x_lock);
    return ok;
}

static int get_attributes(Display *d, Window w, void *arg)
{
    XWindowAttributes attributes;
    return XGetWindowAttributes(d, w, &attributes) != 0;
}

int IsWindow(int hwnd)
{
    return hwnd != 0 && x_request(get_attributes, (Window)(unsigned int)hwnd, NULL);
}

static int post(Display *d, Window w, void *arg)
{
    XEvent event = { 0 };
    event.xclient.type = ClientMessage;
    event.xclient.window = w;
    event.xclient.message_type = XInternAtom(d, "_SWF_PostMessageAtom", False);
    event.xclient.format = 32;
    for (int i = 0; i < 4; i++) event.xclient.data.l[i] = ((long *)arg)[i];
    return XSendEvent(d, w, False, NoEventMask, &event) != 0;
}

/* lParam is declared ByRef As Object, so it arrives as a VARIANT*; as on Windows, that pointer is
 * the message's lParam (the X server carries each of the four values as 32 bits). The message is
 * queued to the window's thread and handled there after this returns, so the window procedure's
 * result cannot come back: the return value is 0. */
int SendMessageA(int hwnd, int wMsg, int wParam, void *lParam)
{
    long data[4] = { (unsigned int)hwnd, wMsg, wParam, (long)lParam };
    x_request(post, (Window)(unsigned int)hwnd, data);
    return 0;
}

/* Returns the layout's handle when the registry has a key for the KLID, otherwise 0. The handle
 * is the KLID itself for a layout with a device part (an IME, E0xx....), or the language id in
 * both halves for a plain layout (00000409 gives 0x04090409). */
unsigned int LoadKeyboardLayout(const char *pwszKLID, unsigned int Flags)
{
    const char *root = getenv("MONO_REGISTRY_PATH");
    char path[4096];
    struct stat st;
    unsigned int klid;
    int n = snprintf(path, sizeof path, "%s/LocalMachine/system/currentcontrolset/control/keyboard layouts/",
                     root ? root : "/etc/mono/registry");
    if (!pwszKLID || !*pwszKLID) return 0;
    for (const char *p = pwszKLID; *p && n < (int)sizeof path - 1; p++) path[n++] = tolower((unsigned char)*p);
    path[n] = 0;
    if (stat(path, &st) != 0 || !S_ISDIR(st.st_mode)) return 0;
    klid = (unsigned int)strtoul(pwszKLID, NULL, 16);
    return (klid & 0xFFFF0000u) ? klid : (klid << 16) | klid;
}
