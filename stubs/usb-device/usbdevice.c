/*
 * Stand-in for one USB sensor together with the part of libusb-1.0 that stubs/LibUsbDotNet
 * calls, and only that. Built by stubs/Makefile as libusb-1.0.so.0; with its folder first on
 * LD_LIBRARY_PATH it is loaded instead of Debian's libusb.
 *
 * The one device: VID 19A2, PID 5001, configuration 1 with interface 0, bulk OUT endpoint 0x02
 * and bulk IN endpoint 0x81. Transfers need interface 0 claimed (LIBUSB_ERROR_NOT_FOUND
 * otherwise). What is written to 0x02 comes back from 0x81; a read with nothing pending
 * ends with LIBUSB_ERROR_TIMEOUT after its timeout (0 waits for ever, as in libusb).
 */
#include <errno.h>
#include <pthread.h>
#include <string.h>
#include <time.h>

#define VID 0x19A2
#define PID 0x5001
#define EP_OUT 0x02
#define EP_IN 0x81

enum {
    LIBUSB_SUCCESS = 0,
    LIBUSB_ERROR_NO_DEVICE = -4,
    LIBUSB_ERROR_NOT_FOUND = -5,
    LIBUSB_ERROR_TIMEOUT = -7,
};

struct device {
    int open;
    int claimed;
    unsigned char pending[65536];
    int count;
    pthread_mutex_t lock;
    pthread_cond_t changed;
};

static struct device sensor = { 0, 0, {0}, 0, PTHREAD_MUTEX_INITIALIZER, PTHREAD_COND_INITIALIZER };
static int context;

int libusb_init(void **ctx)
{
    if (ctx)
        *ctx = &context;
    return LIBUSB_SUCCESS;
}

void libusb_exit(void *ctx)
{
    (void)ctx;
}

struct device *libusb_open_device_with_vid_pid(void *ctx, unsigned short vid, unsigned short pid)
{
    (void)ctx;
    if (vid != VID || pid != PID)
        return NULL;
    pthread_mutex_lock(&sensor.lock);
    sensor.open = 1;
    sensor.claimed = 0;
    sensor.count = 0;
    pthread_mutex_unlock(&sensor.lock);
    return &sensor;
}

int libusb_set_configuration(struct device *dev, int configuration)
{
    if (!dev->open)
        return LIBUSB_ERROR_NO_DEVICE;
    return configuration == 1 ? LIBUSB_SUCCESS : LIBUSB_ERROR_NOT_FOUND;
}

int libusb_claim_interface(struct device *dev, int iface)
{
    if (!dev->open)
        return LIBUSB_ERROR_NO_DEVICE;
    if (iface != 0)
        return LIBUSB_ERROR_NOT_FOUND;
    dev->claimed = 1;
    return LIBUSB_SUCCESS;
}

int libusb_release_interface(struct device *dev, int iface)
{
    if (!dev->open)
        return LIBUSB_ERROR_NO_DEVICE;
    if (iface != 0 || !dev->claimed)
        return LIBUSB_ERROR_NOT_FOUND;
    dev->claimed = 0;
    return LIBUSB_SUCCESS;
}

void libusb_close(struct device *dev)
{
    pthread_mutex_lock(&dev->lock);
    dev->open = 0;
    pthread_cond_broadcast(&dev->changed);
    pthread_mutex_unlock(&dev->lock);
}

/* Waits on the device's condition until the deadline; returns 0 once it has passed. */
static int wait_until(struct device *dev, const struct timespec *deadline, unsigned int timeout)
{
    if (timeout == 0) {
        pthread_cond_wait(&dev->changed, &dev->lock);
        return 1;
    }
    return pthread_cond_timedwait(&dev->changed, &dev->lock, deadline) != ETIMEDOUT;
}

int libusb_bulk_transfer(struct device *dev, unsigned char endpoint, unsigned char *data,
                         int length, int *transferred, unsigned int timeout)
{
    struct timespec deadline;
    int n, rc = LIBUSB_SUCCESS;

    *transferred = 0;
    if ((endpoint != EP_OUT && endpoint != EP_IN) || !dev->claimed)
        return LIBUSB_ERROR_NOT_FOUND;
    clock_gettime(CLOCK_REALTIME, &deadline);
    deadline.tv_sec += timeout / 1000;
    deadline.tv_nsec += (long)(timeout % 1000) * 1000000L;
    if (deadline.tv_nsec >= 1000000000L) {
        deadline.tv_sec++;
        deadline.tv_nsec -= 1000000000L;
    }

    pthread_mutex_lock(&dev->lock);
    if (endpoint == EP_OUT) {
        /* Waits for room for the whole write. */
        while (dev->open && dev->count + length > (int)sizeof dev->pending)
            if (!wait_until(dev, &deadline, timeout))
                break;
        if (!dev->open)
            rc = LIBUSB_ERROR_NO_DEVICE;
        else if (dev->count + length > (int)sizeof dev->pending)
            rc = LIBUSB_ERROR_TIMEOUT;
        else {
            memcpy(dev->pending + dev->count, data, length);
            dev->count += length;
            *transferred = length;
        }
    } else {
        while (dev->open && dev->count == 0)
            if (!wait_until(dev, &deadline, timeout))
                break;
        if (!dev->open)
            rc = LIBUSB_ERROR_NO_DEVICE;
        else if (dev->count == 0)
            rc = LIBUSB_ERROR_TIMEOUT;
        else {
            n = dev->count < length ? dev->count : length;
            memcpy(data, dev->pending, n);
            memmove(dev->pending, dev->pending + n, dev->count - n);
            dev->count -= n;
            *transferred = n;
        }
    }
    pthread_cond_broadcast(&dev->changed);
    pthread_mutex_unlock(&dev->lock);
    return rc;
}

const char *libusb_error_name(int code)
{
    switch (code) {
    case LIBUSB_SUCCESS: return "LIBUSB_SUCCESS";
    case LIBUSB_ERROR_NO_DEVICE: return "LIBUSB_ERROR_NO_DEVICE";
    case LIBUSB_ERROR_NOT_FOUND: return "LIBUSB_ERROR_NOT_FOUND";
    case LIBUSB_ERROR_TIMEOUT: return "LIBUSB_ERROR_TIMEOUT";
    default: return "**UNKNOWN**";
    }
}
