/* Native shim for ADOMD.NET under Mono: stands in for kernel32's GetConsoleWindow (no console window here). */
void *GetConsoleWindow(void) { return 0; }
