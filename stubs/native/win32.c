/* Stand-in for the Windows user32.dll and gdi32.dll calls of the add-on's message window, which
   Linux does not have. Mono's dllmap (NorneFen.exe.config) points both names here. Plain: window
   styles are kept per window, regions are handles, layered-window attributes are accepted. */
#include <stdint.h>

#define SLOTS 256
static intptr_t windows[SLOTS];
static int32_t styles[SLOTS];
static intptr_t next_region = 1;

static int slot(intptr_t hwnd)
{
    for (int i = 0; i < SLOTS; i++)
        if (windows[i] == hwnd) return i;
    for (int i = 0; i < SLOTS; i++)
        if (windows[i] == 0) { windows[i] = hwnd; styles[i] = 0; return i; }
    return -1;
}

int32_t GetWindowLong(intptr_t hwnd, int32_t index)
{
    int s = slot(hwnd);
    return s < 0 || index != -20 ? 0 : styles[s];
}

int32_t SetWindowLong(intptr_t hwnd, int32_t index, int32_t value)
{
    int s = slot(hwnd);
    if (s < 0 || index != -20) return 0;
    int32_t old = styles[s];
    styles[s] = value;
    return old;
}

int32_t SetLayeredWindowAttributes(intptr_t hwnd, int32_t key, uint8_t alpha, int32_t flags)
{
    int s = slot(hwnd);
    /* Only a layered window (WS_EX_LAYERED) takes attributes. */
    return s >= 0 && (styles[s] & 0x80000) ? 1 : 0;
}

int32_t SetWindowRgn(intptr_t hwnd, intptr_t region, int32_t redraw)
{
    return hwnd != 0 ? 1 : 0;
}

int32_t CreateRectRgn(int32_t x1, int32_t y1, int32_t x2, int32_t y2)
{
    return (int32_t)next_region++;
}

int32_t CreateRoundRectRgn(int32_t x1, int32_t y1, int32_t x2, int32_t y2, int32_t w, int32_t h)
{
    return (int32_t)next_region++;
}

intptr_t DeleteObject(intptr_t object)
{
    return object != 0 ? 1 : 0;
}

int32_t SelectObject(int32_t hdc, int32_t object)
{
    return 0;
}

int32_t CombineRgn(int32_t dest, int32_t src1, int32_t src2, int32_t mode)
{
    return dest != 0 ? 2 : 0;
}
