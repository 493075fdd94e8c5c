/* Stand-in for user32.dll's SetClassLong and SetClassLongPtr, which Mono's user32 map
   (libMonoSupportW) does not export. modGenerale.DisableCloseButton/EnableCloseButton call them
   to hide the update window's close button; there is no window class to change here, so both
   do nothing and return 0 (the previous value), as the callers ignore it. */
long SetClassLong(void *hWnd, int nIndex, unsigned int dwNewLong) { return 0; }
long SetClassLongPtr(void *hWnd, int nIndex, void *dwNewLong) { return 0; }
