/* Stand-in for the hub's vendor HID library (Dll/hiddll.dll) and for the hub itself, a USB device
   that can't be had here. It exports only the calls the program makes.
   One hub (vendor 04B4, product 2000, handle 1) is plugged in while the hub file exists: the
   environment variable HIDDLL_HUB names it, else hub.txt in the working folder. Each line of hex
   bytes appended to that file is one input report; each report the program writes is appended as
   a line of hex bytes to the hub file's name plus ".out". Events are raised on the caller's thread,
   at hidConnect and at each call into the library. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define HUB_HANDLE 1
#define HUB_VENDOR 0x04B4
#define HUB_PRODUCT 0x2000
#define INPUT_REPORT_LENGTH 33
#define OUTPUT_REPORT_LENGTH 22

static void (*device_change_callback)(void);
static void (*device_plugged_callback)(int);
static void (*device_unplugged_callback)(int);
static void (*read_notify_callback)(int, int);
static int connected, plugged, read_notify, report_ready, polling;
static long read_offset;
static unsigned char report[INPUT_REPORT_LENGTH];

static const char *hub_file(void)
{
    const char *name = getenv("HIDDLL_HUB");
    return name && *name ? name : "hub.txt";
}

static int hub_ready(void)
{
    return connected && plugged;
}

static int is_hub(short vendor_id, short product_id)
{
    return hub_ready() && (unsigned short)vendor_id == HUB_VENDOR && (unsigned short)product_id == HUB_PRODUCT;
}

static void parse_report(const char *line)
{
    char *end;
    int count;
    memset(report, 0, sizeof report);
    for (count = 0; count < INPUT_REPORT_LENGTH; count++, line = end) {
        unsigned long value = strtoul(line, &end, 16);
        if (end == line)
            break;
        report[count] = (unsigned char)value;
    }
    report_ready = 1;
}

/* Raises the events for what changed in the hub file since the last look. A callback that calls
   into the library again does not start them again. */
static void poll_hub(void)
{
    FILE *file;
    char line[1024];
    if (!connected || polling)
        return;
    polling = 1;
    file = fopen(hub_file(), "r");
    if ((file != NULL) != plugged) {
        plugged = file != NULL;
        read_notify = report_ready = 0;
        read_offset = 0;
        if (device_change_callback)
            device_change_callback();
        if (plugged && device_plugged_callback)
            device_plugged_callback(HUB_HANDLE);
        if (!plugged && device_unplugged_callback)
            device_unplugged_callback(HUB_HANDLE);
    }
    if (file) {
        fseek(file, read_offset, SEEK_SET);
        while (hub_ready() && fgets(line, sizeof line, file) && strchr(line, '\n')) {
            read_offset = ftell(file);
            if (!read_notify)
                continue;
            parse_report(line);
            if (read_notify_callback)
                read_notify_callback(HUB_HANDLE, 0);
        }
        fclose(file);
    }
    polling = 0;
}

int hidConnect(int host_window)
{
    connected = 1;
    plugged = 0;
    poll_hub();
    return 1;
}

int hidDisconnect(void)
{
    connected = plugged = read_notify = report_ready = 0;
    return 1;
}

void hidSetDeviceChangeCallback(void (*callback)(void)) { device_change_callback = callback; poll_hub(); }
void hidSetDevicePluggedCallback(void (*callback)(int)) { device_plugged_callback = callback; poll_hub(); }
void hidSetDeviceUnpluggedCallback(void (*callback)(int)) { device_unplugged_callback = callback; poll_hub(); }
void hidSetReadNotifyCallback(void (*callback)(int, int)) { read_notify_callback = callback; poll_hub(); }

short hidGetVendorID(int handle)
{
    poll_hub();
    return handle == HUB_HANDLE ? HUB_VENDOR : 0;
}

short hidGetProductID(int handle)
{
    poll_hub();
    return handle == HUB_HANDLE ? HUB_PRODUCT : 0;
}

int hidGetHandle(short vendor_id, short product_id)
{
    poll_hub();
    return is_hub(vendor_id, product_id) ? HUB_HANDLE : 0;
}

int hidIsAvailable(short vendor_id, short product_id)
{
    poll_hub();
    return is_hub(vendor_id, product_id);
}

int hidGetItemCount(void)
{
    poll_hub();
    return hub_ready();
}

int hidGetInputReportLength(int handle)
{
    poll_hub();
    return handle == HUB_HANDLE && hub_ready() ? INPUT_REPORT_LENGTH : 0;
}

int hidGetOutputReportLength(int handle)
{
    poll_hub();
    return handle == HUB_HANDLE && hub_ready() ? OUTPUT_REPORT_LENGTH : 0;
}

void hidSetReadNotify(int handle, int enable)
{
    poll_hub();
    if (handle == HUB_HANDLE && hub_ready())
        read_notify = enable;
}

int hidRead(int handle, unsigned char *buffer)
{
    poll_hub();
    if (handle != HUB_HANDLE || !hub_ready() || !report_ready)
        return 0;
    memcpy(buffer, report, INPUT_REPORT_LENGTH);
    report_ready = 0;
    return 1;
}

int hidWriteEx(short vendor_id, short product_id, const unsigned char *buffer)
{
    char out_file[4096];
    FILE *file;
    int index;
    poll_hub();
    if (!is_hub(vendor_id, product_id))
        return 0;
    snprintf(out_file, sizeof out_file, "%s.out", hub_file());
    file = fopen(out_file, "a");
    if (!file)
        return 0;
    for (index = 0; index < OUTPUT_REPORT_LENGTH; index++)
        fprintf(file, index ? " %02X" : "%02X", buffer[index]);
    fputc('\n', file);
    fclose(file);
    return 1;
}
