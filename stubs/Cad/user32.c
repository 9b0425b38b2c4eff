/* Stand-in for user32.dll (Windows), which is not here: the window calls that the add-in makes
   to bring CAD or Excel to the front. It keeps the handle last brought to the front. */
static void *foreground;

int SetForegroundWindow(void *window) { foreground = window; return 1; }

void *GetForegroundWindow(void) { return foreground; }

int ShowWindowAsync(void *window, int command) { return 1; }
