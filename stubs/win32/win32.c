/* Stand-in for the few Windows API functions (kernel32, user32) that the DMM Tool calls and that
   Mono on Linux lacks. Mono maps them here through the dllmap in DMMTool.exe.config (see
   win32.targets). No Windows menu handles exist under Mono (its forms draw their own menus), so
   the menu functions answer as Windows does for a window without a menu. */
#include <stdint.h>

/* SetThreadExecutionState: keeps the state the thread asked for and returns the previous one,
   as Windows does. ES_CONTINUOUS (0x80000000) makes a state last; without it the call only
   resets the idle timers once and the lasting state stays as it was. */
static uint32_t execution_state = 0x80000000u;

uint32_t SetThreadExecutionState(uint32_t state)
{
    uint32_t previous = execution_state;
    if (state & 0x80000000u)
        execution_state = state;
    return previous;
}

/* GetMenu: the window has no Windows menu. */
void *GetMenu(void *hwnd)
{
    (void)hwnd;
    return 0;
}

/* GetMenuItemInfo, SetMenuItemInfo: there are no Windows menu handles under Mono, so every
   handle is invalid and the calls fail, as Windows does for an invalid handle. */
int GetMenuItemInfo(void *hmenu, unsigned int item, int by_position, void *info)
{
    (void)hmenu; (void)item; (void)by_position; (void)info;
    return 0;
}

int SetMenuItemInfo(void *hmenu, unsigned int item, int by_position, void *info)
{
    (void)hmenu; (void)item; (void)by_position; (void)info;
    return 0;
}

/* DrawMenuBar: nothing to redraw without a Windows menu. */
int DrawMenuBar(void *hwnd)
{
    (void)hwnd;
    return 0;
}

/* GetScrollRange, GetScrollPos: Mono's controls keep their scroll bars to themselves and a
   handle tells this library nothing about them, so every window answers as a Windows window
   without a standard scroll bar does: range 0..0, position 0. The DMM Tool's log therefore
   always counts as scrolled to the bottom and keeps following new rows. */
int GetScrollRange(void *hwnd, int bar, int *min_pos, int *max_pos)
{
    (void)hwnd; (void)bar;
    *min_pos = 0;
    *max_pos = 0;
    return 1;
}

int GetScrollPos(void *hwnd, int bar)
{
    (void)hwnd; (void)bar;
    return 0;
}

/* SendMessage: no Windows window receives messages under Mono; the message (WM_SETREDRAW for
   BeginUpdate/EndUpdate) is dropped and 0 returned. */
intptr_t SendMessage(void *hwnd, unsigned int msg, intptr_t wparam, intptr_t lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
