/* Replacement for winusb.dll: only the calls that WinUsbDevice makes. One interface with a bulk IN
   pipe (0x81) and a bulk OUT pipe (0x02) that carry messages to and from the stand-in device
   (device.c). A read with nothing pending fails, as a timed-out WinUsb_ReadPipe does. */
#include <stdint.h>
#include "device.h"

#define PIPE_IN 0x81
#define PIPE_OUT 0x02

typedef struct {
    unsigned char bLength, bDescriptorType, bInterfaceNumber, bAlternateSetting, bNumEndpoints,
        bInterfaceClass, bInterfaceSubClass, bInterfaceProtocol, iInterface;
} USB_INTERFACE_DESCRIPTOR;

typedef struct {
    int32_t PipeType; /* 2: UsbdPipeTypeBulk */
    unsigned char PipeId;
    uint16_t MaximumPacketSize;
    unsigned char Interval;
} WINUSB_PIPE_INFORMATION;

static int interface_handle;
#define INTERFACE ((void *)&interface_handle)

int WinUsb_Initialize(void *device, void **iface) {
    if (device != DEVICE_HANDLE || !device_present()) return 0;
    *iface = INTERFACE;
    return 1;
}

int WinUsb_QueryInterfaceSettings(void *iface, unsigned char alt, USB_INTERFACE_DESCRIPTOR *d) {
    if (iface != INTERFACE || alt != 0) return 0;
    *d = (USB_INTERFACE_DESCRIPTOR){9, 4, 0, 0, 2, 0xFF, 0, 0, 0};
    return 1;
}

int WinUsb_QueryPipe(void *iface, unsigned char alt, unsigned char index, WINUSB_PIPE_INFORMATION *p) {
    if (iface != INTERFACE || alt != 0 || index > 1) return 0;
    *p = (WINUSB_PIPE_INFORMATION){2, index == 0 ? PIPE_IN : PIPE_OUT, 64, 0};
    return 1;
}

int WinUsb_WritePipe(void *iface, unsigned char pipe, const unsigned char *buf, uint32_t len,
                     uint32_t *transferred, void *overlapped) {
    (void)overlapped;
    if (iface != INTERFACE || pipe != PIPE_OUT || !device_present()) return 0;
    device_write(buf, len);
    if (transferred != 0) *transferred = len;
    return 1;
}

int WinUsb_ReadPipe(void *iface, unsigned char pipe, unsigned char *buf, uint32_t len,
                    uint32_t *transferred, void *overlapped) {
    uint32_t n;
    (void)overlapped;
    if (iface != INTERFACE || pipe != PIPE_IN) return 0;
    n = (uint32_t)device_read(buf, len);
    if (transferred != 0) *transferred = n;
    return n > 0;
}

int WinUsb_SetPipePolicy(void *iface, unsigned char pipe, uint32_t type, uint32_t len, void *value) {
    (void)type; (void)len; (void)value;
    return iface == INTERFACE && (pipe == PIPE_IN || pipe == PIPE_OUT);
}

int WinUsb_FlushPipe(void *iface, unsigned char pipe) {
    if (iface != INTERFACE) return 0;
    if (pipe == PIPE_IN) device_flush();
    return 1;
}

int WinUsb_Free(void *iface) { return iface == INTERFACE; }
