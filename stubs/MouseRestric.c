/* Stand-in for MouseRestric.dll, the Windows hook library that Form1 declares, which cannot be had
   here. On X11 it keeps the pointer of the display named by DISPLAY inside the rectangle given to
   InstallHook, left <= x < right and top <= y < bottom, by polling it from a thread and warping it
   back to the nearest point inside. Built by src/MouseRestric.vbproj as libMouseRestric.so. */
#include <X11/Xlib.h>
#include <pthread.h>
#include <unistd.h>

#define WH_MOUSE_LL 14

static Display *display;
static pthread_t poller;
static volatile int hooked;
static int left, top, right, bottom;

static int clamp(int value, int low, int high)
{
    return value < low ? low : value > high ? high : value;
}

static void *keep_inside(void *unused)
{
    Window root = DefaultRootWindow(display), root_return, child;
    int x, y, window_x, window_y, inside_x, inside_y;
    unsigned int mask;

    while (hooked) {
        if (XQueryPointer(display, root, &root_return, &child, &x, &y, &window_x, &window_y, &mask)) {
            inside_x = clamp(x, left, right - 1);
            inside_y = clamp(y, top, bottom - 1);
            if (inside_x != x || inside_y != y) {
                XWarpPointer(display, None, root, 0, 0, 0, 0, inside_x, inside_y);
                XFlush(display);
            }
        }
        usleep(2000);
    }
    return unused;
}

int InstallHook(int hook_type, int hwnd, int l, int t, int r, int b)
{
    if (hook_type != WH_MOUSE_LL || hooked || !(display = XOpenDisplay(NULL)))
        return 0;
    left = l, top = t, right = r, bottom = b;
    hooked = 1;
    if (pthread_create(&poller, NULL, keep_inside, NULL) == 0)
        return 1;
    hooked = 0;
    XCloseDisplay(display);
    return 0;
}

int UnHook(void)
{
    if (!hooked)
        return 0;
    hooked = 0;
    pthread_join(poller, NULL);
    XCloseDisplay(display);
    return 1;
}
