/* Stand-in for the desktop calls of user32.dll, for Mono on Linux: a plain desktop that is never
   locked and has no screen saver running. Found as libuser32.so through LD_LIBRARY_PATH (stubs/run). */
#include <stdint.h>

#define SPI_SCREENSAVERRUNNING 114

int64_t OpenDesktopA(const char *desktop, int64_t flags, int inherit, int64_t access)
{
    return 1;                                    /* a handle to the one desktop */
}

int SwitchDesktop(int64_t desktop)
{
    return 1;                                    /* succeeds: the desktop is not locked */
}

int64_t SystemParametersInfoA(int64_t action, int64_t param, int64_t *value, int64_t winini)
{
    if (action == SPI_SCREENSAVERRUNNING && value) *value = 0;
    return 1;
}
