/*
 * Stand-in for the FTDI D2XX driver ftd2xx.dll, built as libftd2xx.so, which Mono probes for it.
 * One adapter, described "TWE-Lite-R", on COM3 (the port of stubs/SerialPort.vb), with the module
 * behind it. In CBUS bit-bang mode (0x20) the low nibble of the mask drives RESET (bit 2) and
 * PGM (bit 3): releasing RESET with PGM low starts the boot loader, with PGM high the application,
 * which sends one start-up line and then echoes what is written, read back through FT_Read.
 */
#include <stdint.h>
#include <string.h>

#define FT_OK 0
#define FT_DEVICE_NOT_FOUND 2
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1
#define FT_OPEN_BY_DESCRIPTION 2
#define COM_PORT_NUMBER 3
#define RESET_BIT 0x04
#define PGM_BIT 0x08
#define STARTUP_LINE "\r\n!INF stand-in module: application started\r\n"

static int adapter;                             /* its address is the handle */
static unsigned char pins = RESET_BIT | PGM_BIT;
static int app_running;
static unsigned char waiting[4096];             /* what the module has sent, not read yet */
static unsigned waiting_len;

static void module_send(const void *data, unsigned len)
{
    if (len > sizeof waiting - waiting_len) len = sizeof waiting - waiting_len;
    memcpy(waiting + waiting_len, data, len);
    waiting_len += len;
}

unsigned FT_ListDevices(void *arg1, void *arg2, uint32_t flags)
{
    if (flags & FT_LIST_NUMBER_ONLY) {
        *(uint32_t *)arg1 = 1;
        return FT_OK;
    }
    if (!(flags & FT_LIST_BY_INDEX) || (uint32_t)(uintptr_t)arg1 != 0) return FT_DEVICE_NOT_FOUND;
    if ((flags & 0xF) == FT_OPEN_BY_SERIAL_NUMBER) strcpy(arg2, "STANDIN01");
    else if ((flags & 0xF) == FT_OPEN_BY_DESCRIPTION) strcpy(arg2, "TWE-Lite-R");
    else return FT_DEVICE_NOT_FOUND;
    return FT_OK;
}

unsigned FT_Open(int device, void **handle)
{
    if (device != 0) return FT_DEVICE_NOT_FOUND;
    *handle = &adapter;
    return FT_OK;
}

unsigned FT_Close(void *handle) { return FT_OK; }

unsigned FT_GetComPortNumber(void *handle, int32_t *port)
{
    *port = COM_PORT_NUMBER;
    return FT_OK;
}

unsigned FT_SetBaudRate(void *handle, uint32_t baud) { return FT_OK; }

unsigned FT_SetDataCharacteristics(void *handle, unsigned char bits, unsigned char stop, unsigned char parity) { return FT_OK; }

unsigned FT_SetTimeouts(void *handle, uint32_t read_ms, uint32_t write_ms) { return FT_OK; }

unsigned FT_SetBitMode(void *handle, unsigned char mask, unsigned char mode)
{
    if (mode != 0x20) return FT_OK;
    unsigned char now = mask & 0x0F;
    if (!(pins & RESET_BIT) && (now & RESET_BIT)) {     /* RESET released: the module starts */
        waiting_len = 0;
        app_running = (now & PGM_BIT) != 0;
        if (app_running) module_send(STARTUP_LINE, strlen(STARTUP_LINE));
    }
    pins = now;
    return FT_OK;
}

unsigned FT_Write(void *handle, const void *buffer, uint32_t len, uint32_t *written)
{
    if (app_running) module_send(buffer, len);          /* the console echoes */
    *written = len;
    return FT_OK;
}

unsigned FT_Read(void *handle, void *buffer, uint32_t len, uint32_t *read)
{
    if (len > waiting_len) len = waiting_len;
    memcpy(buffer, waiting, len);
    memmove(waiting, waiting + len, waiting_len - len);
    waiting_len -= len;
    *read = len;
    return FT_OK;
}
