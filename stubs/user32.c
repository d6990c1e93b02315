/* Stand-in for user32's SetForegroundWindow, which mainForm declares from "user32.dll" and Mono
 * loads as libuser32.so. The window manager is not rebuilt: it only reports success. */
int SetForegroundWindow(int hwnd)
{
    (void)hwnd;
    return 1;
}
