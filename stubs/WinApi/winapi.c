/*
 * Stand-in for the Windows user32/uxtheme functions that the GUI calls by P/Invoke, so that
 * the project's code runs under Mono on Linux. Built into libwinapi.so beside the programs
 * (root Directory.Build.targets); the dllmap files of the calling assemblies map user32 and
 * uxtheme to it. Under Mono no window is a native Win32 window: each function does the
 * plainest thing that lets the callers go on.
 */
#include <stdint.h>

typedef int BOOL;

/* Icons made by Bitmap.GetHicon are managed by Mono: releasing one always succeeds. */
BOOL DestroyIcon(void *hIcon)
{
    (void)hIcon;
    return 1;
}

/* Window longs (styles) are kept per window and index in a small table. */
#define WINDOW_LONGS 256

static struct { void *hWnd; int nIndex; intptr_t value; } window_longs[WINDOW_LONGS];
static int window_long_count;

static int find_window_long(void *hWnd, int nIndex)
{
    for (int i = 0; i < window_long_count; i++)
        if (window_longs[i].hWnd == hWnd && window_longs[i].nIndex == nIndex)
            return i;
    return -1;
}

intptr_t GetWindowLongPtr(void *hWnd, int nIndex)
{
    int i = find_window_long(hWnd, nIndex);
    return i < 0 ? 0 : window_longs[i].value;
}

/* Returns the previous value, as Windows does. */
intptr_t SetWindowLongPtr(void *hWnd, int nIndex, intptr_t value)
{
    int i = find_window_long(hWnd, nIndex);
    if (i < 0) {
        if (window_long_count == WINDOW_LONGS)
            return 0;
        i = window_long_count++;
        window_longs[i].hWnd = hWnd;
        window_longs[i].nIndex = nIndex;
        window_longs[i].value = 0;
    }
    intptr_t previous = window_longs[i].value;
    window_longs[i].value = value;
    return previous;
}

int GetWindowLong(void *hWnd, int nIndex)
{
    return (int)GetWindowLongPtr(hWnd, nIndex);
}

int SetWindowLong(void *hWnd, int nIndex, int value)
{
    return (int)SetWindowLongPtr(hWnd, nIndex, value);
}

/* There are no native windows to receive a message: every message answers 0. */
intptr_t SendMessage(void *hWnd, int msg, intptr_t wParam, intptr_t lParam)
{
    (void)hWnd; (void)msg; (void)wParam; (void)lParam;
    return 0;
}

/* No native child or sibling windows. */
void *GetWindow(void *hWnd, int wCmd)
{
    (void)hWnd; (void)wCmd;
    return 0;
}

/* Fails (returns 0): the callers then fall back to an empty size. */
BOOL GetClientRect(void *hWnd, void *lpRect)
{
    (void)hWnd; (void)lpRect;
    return 0;
}

/* No window class: an empty name, length 0. */
int GetClassName(intptr_t hWnd, char *lpClassName, int nMaxCount)
{
    (void)hWnd;
    if (lpClassName && nMaxCount > 0)
        lpClassName[0] = 0;
    return 0;
}

/* No key is reported pressed or toggled. */
short GetKeyState(int nVirtKey)
{
    (void)nVirtKey;
    return 0;
}

/* uxtheme: visual styles are never active, a window never has a theme. */
BOOL IsThemeActive(void)
{
    return 0;
}

/* Taking the theme off a window that has none succeeds (S_OK). */
int SetWindowTheme(void *hWnd, const void *pszSubAppName, const void *pszSubIdList)
{
    (void)hWnd; (void)pszSubAppName; (void)pszSubIdList;
    return 0;
}

void *GetWindowTheme(void *hWnd)
{
    (void)hWnd;
    return 0;
}
