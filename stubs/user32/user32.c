/* Stand-in for the two functions of Windows' user32 that HotkeyControl declares. The operating
 * system is not rebuilt here: this only keeps a table of registrations, and nothing posts
 * WM_HOTKEY, since there is no keyboard. The tests' and the example's builds compile it into
 * libuser32.so beside FENTEDORBaseTools.dll, where Mono finds "user32". */
#define MAX_HOTKEYS 256

struct hotkey { void *hwnd; int id; int modifiers; int vk; int used; };
static struct hotkey table[MAX_HOTKEYS];

/* Returns 0 when the window already holds the id, or another registration holds the same
 * modifiers and key; else records it and returns 1. */
int RegisterHotKey(void *hwnd, int id, int modifiers, int vk)
{
    int i, free_slot = -1;
    for (i = 0; i < MAX_HOTKEYS; i++) {
        if (!table[i].used) {
            if (free_slot < 0) free_slot = i;
        } else if ((table[i].hwnd == hwnd && table[i].id == id) ||
                   (table[i].modifiers == modifiers && table[i].vk == vk)) {
            return 0;
        }
    }
    if (free_slot < 0) return 0;
    table[free_slot] = (struct hotkey){ hwnd, id, modifiers, vk, 1 };
    return 1;
}

/* Removes the window's id; returns 0 when there was none. */
int UnregisterHotKey(void *hwnd, int id)
{
    int i;
    for (i = 0; i < MAX_HOTKEYS; i++) {
        if (table[i].used && table[i].hwnd == hwnd && table[i].id == id) {
            table[i].used = 0;
            return 1;
        }
    }
    return 0;
}
