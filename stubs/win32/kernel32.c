/* Stand-in for Windows' kernel32.dll, built as kernel32.dll.so: a console here has no
   window, so GetConsoleWindow returns 0 (no handle). */
void *GetConsoleWindow(void) { return 0; }
