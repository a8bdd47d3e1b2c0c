/* Stand-in for the user32.dll message queue that MyDoEvents pumps, which Mono's Windows Forms
   does not have: GetMessageA waits one short tick and hands back an empty (WM_NULL) message. */
#include <stdint.h>
#include <string.h>
#include <unistd.h>

typedef struct {
    int32_t hwnd, message, wparam, lparam, time, x, y;
} MSG;

int GetMessageA(MSG *msg, int32_t hwnd, int32_t filter_min, int32_t filter_max)
{
    usleep(10000);
    memset(msg, 0, sizeof *msg);
    return 1;
}

int TranslateAcceleratorA(int32_t hwnd, int32_t table, MSG *msg)
{
    return 0;
}

int TranslateMessage(MSG *msg)
{
    return 0;
}

int DispatchMessageA(MSG *msg)
{
    return 0;
}
