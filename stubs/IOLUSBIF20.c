/*
 * Stand-in for IOLUSBIF20.DLL, the native library of the IO-Link USB master (a device's Windows
 * driver, which can't be had here). It simulates one master and holds only the exports that
 * clsIOLUSBIF20 calls; the test command builds it with gcc into IOLUSBIF20.DLL beside the tests.
 */
#include <stdint.h>
#include <string.h>

enum { IOL_SUCCESS = 0, IOL_INVALID_HANDLE = 1, IOL_INVALID_PARAMETER = 2 };

#define ENTRY_SIZE 64

typedef struct {
    uint32_t TPowerDown1, TRecover1, InitiateWakeup, TWakeup, TransmissionFlags, Baudrate;
    uint32_t StartPatternLength, TMinWait, TWaitReturn, ReturnPatternLength, TPowerDown2;
    uint8_t StartPattern[16];
    uint8_t ReturnPattern[32];
} TTransparentParameter;

typedef struct {
    char Build[20];
    char Datum[20];
    char Version[20];
} TDllInfo;

static const char device_name[] = "IOLUSBIF20 stand-in master";
static int next_handle = 1;   /* every IOL_Create gives a new handle */
static int open_handle;       /* 0 while the master is closed; one caller opens it at a time */
static TTransparentParameter transparent;

int IOL_GetUSBDevices(uint8_t *list, int max_entries)
{
    if (max_entries < 1)
        return 0;
    memset(list, 0, ENTRY_SIZE);
    strcpy((char *)list, device_name);
    return 1;
}

int IOL_Create(const char *device)
{
    if (device == NULL || strcmp(device, device_name) != 0 || open_handle != 0)
        return 0;
    open_handle = next_handle++;
    return open_handle;
}

int IOL_Destroy(int handle)
{
    if (handle == 0 || handle != open_handle)
        return IOL_INVALID_HANDLE;
    open_handle = 0;
    return IOL_SUCCESS;
}

int IOL_SetTransparentMode(int handle, const TTransparentParameter *parameter)
{
    if (handle == 0 || handle != open_handle)
        return IOL_INVALID_HANDLE;
    if (parameter->StartPatternLength > sizeof parameter->StartPattern ||
        parameter->ReturnPatternLength > sizeof parameter->ReturnPattern)
        return IOL_INVALID_PARAMETER;
    transparent = *parameter;
    return IOL_SUCCESS;
}

int IOL_GetDLLInfo(TDllInfo *info)
{
    memset(info, 0, sizeof *info);
    strcpy(info->Build, "stand-in");
    strcpy(info->Datum, __DATE__);
    strcpy(info->Version, "1.0");
    return IOL_SUCCESS;
}
