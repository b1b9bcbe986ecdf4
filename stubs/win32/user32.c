/* Stand-in for Windows' user32.dll, built as user32.dll.so: there is no window here to
   restore or bring forward, so ShowWindow and SetForegroundWindow do nothing and return 0. */
int ShowWindow(void *hWnd, int nCmdShow) { return 0; }
int SetForegroundWindow(void *hWnd) { return 0; }
