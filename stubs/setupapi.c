/* Replacement for setupapi.dll: only the calls that DeviceManagement.FindDeviceFromGuid_64 makes.
   It lists the stand-in device's one path (device.c) for the device's GUID, while it is present.
   Mono reads the path back as UTF-8 at offset 4 of the detail buffer. */
#include <stdint.h>
#include <string.h>
#include "device.h"

typedef struct {
    int32_t cbSize;
    unsigned char InterfaceClassGuid[16];
    int32_t Flags;
    void *Reserved;
} SP_DEVICE_INTERFACE_DATA;

static int device_info_set;

void *SetupDiGetClassDevs(const unsigned char *guid, void *enumerator, void *parent, int32_t flags) {
    (void)guid; (void)enumerator; (void)parent; (void)flags;
    return &device_info_set;
}

int SetupDiEnumDeviceInterfaces(void *set, void *info, const unsigned char *guid, int32_t index,
                                SP_DEVICE_INTERFACE_DATA *data) {
    (void)info;
    if (set != &device_info_set || index != 0 || !device_present() || memcmp(guid, device_guid, 16) != 0)
        return 0;
    memcpy(data->InterfaceClassGuid, device_guid, 16);
    data->Flags = 1; /* SPINT_ACTIVE */
    return 1;
}

int SetupDiGetDeviceInterfaceDetail(void *set, SP_DEVICE_INTERFACE_DATA *data, unsigned char *detail,
                                    int32_t size, int32_t *required, void *info) {
    int32_t need = 4 + (int32_t)strlen(device_path) + 1;
    (void)set; (void)data; (void)info;
    if (required != NULL) *required = need;
    if (detail == NULL || size < need) return 0;
    memcpy(detail + 4, device_path, strlen(device_path) + 1);
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set) { return set == &device_info_set; }
