/* Stand-in for user32.dll: only DisableProcessWindowsGhosting, which does nothing, as there is no window ghosting under X. */
void DisableProcessWindowsGhosting(void) {}
