/* Stand-in for the Windows system DLLs the program imports (kernel32, user32, iphlpapi), for hosts without them:
   mapped in by <dllmap> entries in AlveZa.exe.config. No Windows desktop exists here, so window calls find
   no window and change nothing. No system headers: only a C compiler is needed; long is pointer-sized on
   the Linux targets (LP64). Exported under the names Mono looks up for the program's declarations. */

/* kernel32 SetThreadExecutionState: records the requested state and returns the previous one
   (ES_CONTINUOUS before any call), as Windows does. Register-wide (unsigned long), so it serves both
   an Integer and a Long EXECUTION_STATE declaration. */
static unsigned long execution_state = 0x80000000ul;

unsigned long SetThreadExecutionState(unsigned long flags)
{
    unsigned long previous = execution_state;
    execution_state = flags;
    return previous;
}

/* user32 FindWindowEx: there are no native windows, so no child window is found. */
void *FindWindowEx(void *parent, void *child_after, const void *class_name, const void *window_name)
{
    (void)parent; (void)child_after; (void)class_name; (void)window_name;
    return (void *)0;
}

/* user32 ShowWindow: returns 0, "the window was not visible" (there is no such window). */
int ShowWindow(int hwnd, int cmd_show)
{
    (void)hwnd; (void)cmd_show;
    return 0;
}

/* user32 SendMessage (Unicode entry point): no native window receives messages here; the result is 0. */
long SendMessageW(void *hwnd, int msg, long wparam, long lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 0;
}

/* iphlpapi SendARP: no ARP request can be made through the stand-in; no bytes are written and
   ERROR_NOT_FOUND (1168) is returned, so callers fall back to their own lookup. */
unsigned int SendARP(unsigned int dest_ip, unsigned int src_ip, void *mac_addr, unsigned int *phy_addr_len)
{
    (void)dest_ip; (void)src_ip; (void)mac_addr;
    if (phy_addr_len) *phy_addr_len = 0;
    return 1168u;
}
