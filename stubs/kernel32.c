/* Replacement for kernel32's CreateFile and CloseHandle, as WinUsbDevice calls them: opens the
   stand-in device's path (device.c) while it is present. */
#include <stdint.h>
#include <string.h>
#include "device.h"

void *CreateFile(const char *name, int32_t access, int32_t share, void *security, int32_t disposition,
                 int32_t flags, void *template_file) {
    (void)access; (void)share; (void)security; (void)disposition; (void)flags; (void)template_file;
    if (name != NULL && strcmp(name, device_path) == 0 && device_present()) return DEVICE_HANDLE;
    return (void *)(intptr_t)-1; /* INVALID_HANDLE_VALUE */
}

int CloseHandle(void *handle) { return handle == DEVICE_HANDLE; }
