/* Stand-in for lc1.dll, the driver library of the USB licence dongle that cDongle (002_GarvoTia) reads.
 * There is no dongle on this machine and no way to reach one: every call refuses as the driver does when
 * no dongle is plugged in. A non-zero status is a failure to cDongle; no handle is ever handed out. */

#define LC_SUCCESS 0
#define LC_ERR_INVALID_HANDLE 1
#define LC_ERR_NO_DONGLE 2

typedef struct {
    int developerNumber;
    unsigned char serialNumber[8];
    int setDate;
    int reservation;
} LC_hardware_info;

/* Opens the dongle of a vendor: none is present, so the handle stays as it is. */
int LC_open(int vendor, int index, int *handle)
{
    (void)vendor;
    (void)index;
    (void)handle;
    return LC_ERR_NO_DONGLE;
}

/* Closes a handle from LC_open: as LC_open hands out none, every handle is invalid. */
int LC_close(int handle)
{
    (void)handle;
    return LC_ERR_INVALID_HANDLE;
}

/* Reads developer number and serial of an open dongle: without one the info stays untouched. */
int LC_get_hardware_info(int handle, LC_hardware_info *info)
{
    (void)handle;
    (void)info;
    return LC_ERR_INVALID_HANDLE;
}
