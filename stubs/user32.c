/* Stand-in for the desktop calls of user32.dll, for Mono on Linux: a plain desktop that is never
   locked and has no screen saver running. Found as libuser32.so through LD_LIBRARY_PATH (stubs/run). */
#include <stdint.h>

#define SPI_SCREENSAVERRUNNING 114

void *OpenDesktopA(const char *desktop, uint32_t flags, int inherit, uint32_t access)
{
    return (void *)1;                            /* a handle to the one desktop */
}

int SwitchDesktop(void *desktop)
{
    return 1;                                    /* succeeds: the desktop is not locked */
}

int CloseDesktop(void *desktop)
{
    return 1;
}

int SystemParametersInfoA(uint32_t action, uint32_t param, int32_t *value, uint32_t winini)
{
    if (action == SPI_SCREENSAVERRUNNING && value) *value = 0;
    return 1;
}
