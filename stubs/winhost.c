/*
 * Stand-in for the Windows host that VBGL calls, for Mono on X11: user32's GetDC, gdi32's pixel
 * format calls and opengl32's wgl* calls, done over GLX and Xlib on the running X server. Every
 * other gl* call that VBGL makes is Mesa's own, from the libGL that this library is linked with.
 * Under Mono a Control's Handle is the X window of its client area, so that window is the device.
 */
#include <GL/glx.h>
#include <X11/Xlib.h>
#include <stdint.h>

#define PFD_DOUBLEBUFFER 0x1
#define PFD_SUPPORT_OPENGL 0x20
#define PFD_TYPE_RGBA 0
#define MAX_DEVICES 64

typedef struct {
    uint16_t nSize, nVersion;
    uint32_t dwFlags;
    uint8_t iPixelType, cColorBits, cRedBits, cRedShift, cGreenBits, cGreenShift, cBlueBits, cBlueShift;
    uint8_t cAlphaBits, cAlphaShift, cAccumBits, cAccumRedBits, cAccumGreenBits, cAccumBlueBits;
    uint8_t cAccumAlphaBits, cDepthBits, cStencilBits, cAuxBuffers, iLayerType, bReserved;
    uint32_t dwLayerMask, dwVisibleMask, dwDamageMask;
} PIXELFORMATDESCRIPTOR;

/* The stand-in's own connection to the X server, and the pixel format set on each window. */
static Display *display;
static struct { Window window; int format; } formats[MAX_DEVICES];

static Display *x_display(void)
{
    if (!display)
        display = XOpenDisplay(NULL);
    return display;
}

/* The window's own visual, which any context that draws into it must share. */
static XVisualInfo *window_visual(Window window)
{
    XWindowAttributes attributes;
    XVisualInfo template;
    int count;

    if (!x_display() || !window || !XGetWindowAttributes(display, window, &attributes))
        return NULL;
    template.visualid = XVisualIDFromVisual(attributes.visual);
    return XGetVisualInfo(display, VisualIDMask, &template, &count);
}

void *GetDC(void *hwnd)
{
    return hwnd;
}

/* A pixel format is the id of a GL-capable visual. A window keeps the visual it was made with,
 * so the format chosen is the window's own, when it gives what the descriptor asks. */
int ChoosePixelFormat(void *hdc, const PIXELFORMATDESCRIPTOR *pfd)
{
    XVisualInfo *visual = window_visual((Window)hdc);
    int gl = 0, rgba = 0, doublebuffer = 0, depth = 0, format = 0;

    if (!visual)
        return 0;
    glXGetConfig(display, visual, GLX_USE_GL, &gl);
    glXGetConfig(display, visual, GLX_RGBA, &rgba);
    glXGetConfig(display, visual, GLX_DOUBLEBUFFER, &doublebuffer);
    glXGetConfig(display, visual, GLX_DEPTH_SIZE, &depth);
    if ((gl || !(pfd->dwFlags & PFD_SUPPORT_OPENGL)) && rgba == (pfd->iPixelType == PFD_TYPE_RGBA) &&
        (doublebuffer || !(pfd->dwFlags & PFD_DOUBLEBUFFER)) && depth >= pfd->cDepthBits)
        format = (int)visual->visualid;
    XFree(visual);
    return format;
}

int GetPixelFormat(void *hdc)
{
    for (int i = 0; i < MAX_DEVICES; i++)
        if (formats[i].window == (Window)hdc)
            return formats[i].format;
    return 0;
}

/* As on Windows, a window's pixel format is set once; setting the same one again succeeds. */
int SetPixelFormat(void *hdc, int format, const PIXELFORMATDESCRIPTOR *pfd)
{
    XVisualInfo *visual = window_visual((Window)hdc);
    int own = visual && format == (int)visual->visualid, current = GetPixelFormat(hdc);

    (void)pfd;
    if (visual)
        XFree(visual);
    if (!own || (current && current != format))
        return 0;
    for (int i = 0; i < MAX_DEVICES; i++)
        if (formats[i].window == (Window)hdc || !formats[i].window) {
            formats[i].window = (Window)hdc;
            formats[i].format = format;
            return 1;
        }
    return 0;
}

void *wglCreateContext(void *hdc)
{
    XVisualInfo *visual;
    GLXContext context;

    if (!GetPixelFormat(hdc) || !(visual = window_visual((Window)hdc)))
        return NULL;
    context = glXCreateContext(display, visual, NULL, True);
    XFree(visual);
    return context;
}

int wglMakeCurrent(void *hdc, void *hglrc)
{
    return x_display() && glXMakeCurrent(display, hglrc ? (Window)hdc : None, (GLXContext)hglrc);
}

void *wglGetCurrentContext(void)
{
    return glXGetCurrentContext();
}

/* Mono makes a form's client window as large as the whole form, frame included, though its
 * parent shows only the client area from the top left. GL draws from the bottom left, so the
 * window is trimmed to what is shown, as a client area is on Windows. */
static void trim_to_parent(Window window)
{
    Window root, parent, *children;
    unsigned int count;
    XWindowAttributes own, shown;

    if (!XQueryTree(display, window, &root, &parent, &children, &count))
        return;
    if (children)
        XFree(children);
    if (parent != root && XGetWindowAttributes(display, window, &own) &&
        XGetWindowAttributes(display, parent, &shown) && own.x == 0 && own.y == 0 &&
        (own.width > shown.width || own.height > shown.height)) {
        XResizeWindow(display, window, own.width < shown.width ? own.width : shown.width,
                      own.height < shown.height ? own.height : shown.height);
        XSync(display, False);
    }
}

int wglSwapBuffers(void *hdc)
{
    if (!hdc || !x_display())
        return 0;
    glXSwapBuffers(display, (Window)hdc);
    trim_to_parent((Window)hdc);
    return 1;
}

int wglDeleteContext(void *hglrc)
{
    if (!hglrc || !x_display())
        return 0;
    glXDestroyContext(display, (GLXContext)hglrc);
    return 1;
}
