/*
 * Stand-in for the two kernel32.dll functions that 001's modPrincipal declares: AttachConsole and
 * FreeConsole. Windows DLLs can't be had here, and under Mono those Declare lines throw
 * EntryPointNotFoundException. Renravia.vbproj builds this file with gcc off Windows into
 * libkernel32.so next to Renravia.exe, and the <dllmap> in App.config (Renravia.exe.config) sends
 * "kernel32.dll" to it. Both answer success (a Win32 BOOL TRUE): a Linux process already has its
 * parent's console, so there is nothing to attach or free.
 */
int AttachConsole(int dwProcessId)
{
    (void)dwProcessId;
    return 1;
}

int FreeConsole(void)
{
    return 1;
}
