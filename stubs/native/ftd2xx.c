/*
 * Stand-in for FTD2XX.DLL, the FTDI USB-serial driver library that 006's UsbSerialFtdi.vb calls
 * (WeighConsole's tray menu asks it for an "Active USB port"). There is no FTDI driver here: no
 * device is found. Mapped by the <dllmap> in DallazaCommunication.dll.config.
 */
#include <stdint.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_LIST_BY_NUMBER_ONLY 0x80000000u

int32_t FT_ListDevices(void *arg1, void *arg2, uint32_t flags)
{
    if (flags & FT_LIST_BY_NUMBER_ONLY) {
        if (arg1) *(int32_t *)arg1 = 0;
        return FT_OK;
    }
    return FT_DEVICE_NOT_FOUND;
}

int32_t FT_W32_CreateFile(void *name, int32_t access, int32_t share, int32_t security, int32_t create, int32_t flags, int32_t tmpl) { return -1; }
int32_t FT_GetComPortNumber(int32_t handle, int32_t *port) { return FT_INVALID_HANDLE; }
int32_t FT_Close(int32_t handle) { return FT_INVALID_HANDLE; }
