/* Stand-in for the programmer device (hardware): the interface that the setupapi, kernel32 and
   winusb replacements use to reach it. */
#ifndef DEVICE_H
#define DEVICE_H
#include <stddef.h>

/* The device's WinUSB interface class GUID, as the updater asks for it. */
extern const unsigned char device_guid[16];
/* The one device path that SetupAPI lists, and the handle that CreateFile opens it as. */
extern const char device_path[];
#define DEVICE_HANDLE ((void *)0x1000)
/* 1 while the device is plugged in: ISP_STUB_ABSENT unplugs it. */
int device_present(void);
/* A message written to the device's bulk OUT pipe. */
void device_write(const unsigned char *buf, size_t len);
/* Takes up to len bytes of the device's pending reply; returns how many (0: nothing pending). */
size_t device_read(unsigned char *buf, size_t len);
/* Drops the pending reply. */
void device_flush(void);
#endif
