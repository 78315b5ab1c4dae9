/* Stand-in for the one Windows user32.dll function that the palette imports, which Mono does not
   have. Built by Bricscad.vbproj into libuser32.so beside the program. Nothing to lock here. */
int LockWindowUpdate(void *hWndLock)
{
    (void)hWndLock;
    return 1;
}
