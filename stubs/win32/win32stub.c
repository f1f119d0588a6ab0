/*
 * Stand-in for the Win32 user32/ole32 entry points the project calls through P/Invoke
 * (user32 and ole32 do not exist outside Windows). Mono maps "user32" and "ole32.dll"
 * here through the <assembly>.dll.config dllmap files beside this file.
 * Window longs are kept per window and index (SetWindowLong returns the previous value),
 * SetFocus remembers the focused window and returns the one that had the focus before.
 */
#include <stdint.h>
#include <stdlib.h>

typedef struct slot { intptr_t hwnd; int index; intptr_t value; struct slot *next; } slot;
static slot *slots;
static intptr_t focus;

static intptr_t set_long(intptr_t hwnd, int index, intptr_t value)
{
    slot *s;
    intptr_t old;
    for (s = slots; s; s = s->next)
        if (s->hwnd == hwnd && s->index == index) break;
    if (!s) {
        s = calloc(1, sizeof *s);
        if (!s) return 0;
        s->hwnd = hwnd; s->index = index; s->next = slots; slots = s;
    }
    old = s->value;
    s->value = value;
    return old;
}

int32_t SetWindowLongA(int32_t hwnd, int32_t index, int32_t value)
{
    return (int32_t)set_long(hwnd, index, value);
}

intptr_t SetWindowLongPtrA(intptr_t hwnd, int32_t index, intptr_t value)
{
    return set_long(hwnd, index, value);
}

intptr_t SetFocus(intptr_t hwnd)
{
    intptr_t old = focus;
    focus = hwnd;
    return old;
}

void CoFreeUnusedLibraries(void)
{
}
