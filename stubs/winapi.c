/*
 * Stand-in for the Windows DLLs that src/ calls: hid.dll, setupapi.dll, kernel32.dll (CreateFile)
 * and user32.dll (RegisterDeviceNotification). Mono maps them here through MIDATEC.exe.config.
 *
 * The attached HIDs are the files of the folder that HID_DEVICES names: a file VVVV_PPPP (hex
 * vendor and product ID) is one device, listed in name order. Its content, one hex byte, is the
 * data byte of the Input report it sends; reports are 2 bytes (report ID 0, one byte) both ways.
 * The device keeps one Input report waiting, made from the file's content when the last one was
 * read; an empty file sends nothing; a deleted file is unplugged. Output reports are appended to
 * VVVV_PPPP.out as a line of hex bytes.
 *
 * An opened device is a pty: Mono opens its slave (so that a FileStream takes the handle) and a
 * thread serves the master as the device. Closing the master makes a pending read fail, which is
 * done on unplugging and when the program closes its handle. Mono closes a handle only once no read
 * holds it, so a read pending at the program's close ends with the next report or an unplugging.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>
#include <mono/jit/jit.h>
#include <mono/metadata/appdomain.h>
#include <mono/metadata/class.h>
#include <mono/metadata/object.h>

#define INVALID_HANDLE ((intptr_t)-1)
#define REPORT_LENGTH 2

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
static const GUID hid_guid = {0x4D1E55B2, 0xF16F, 0x11CF, {0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};

/* An opened handle: the slave descriptor the program holds, and the device serving the master. */
typedef struct Device {
    int fd, master;
    dev_t rdev;
    char path[4096];
    struct Device *next;
} Device;

static Device *devices;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static const char *folder(void) {
    const char *dir = getenv("HID_DEVICES");
    return dir ? dir : ".";
}

/* A device file's name: VVVV_PPPP in hex. */
static int is_device_name(const char *name) {
    if (strlen(name) != 9 || name[4] != '_') return 0;
    for (int i = 0; i < 9; i++)
        if (i != 4 && !isxdigit((unsigned char)name[i])) return 0;
    return 1;
}

static int still_open(Device *d) {
    struct stat st;
    return fstat(d->fd, &st) == 0 && st.st_rdev == d->rdev;
}

static Device *find(intptr_t handle) {
    pthread_mutex_lock(&lock);
    Device *d = devices;
    while (d && !(d->fd == handle && still_open(d))) d = d->next;
    pthread_mutex_unlock(&lock);
    return d;
}

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

/* The device: takes Output reports, keeps one Input report waiting, until unplugged or closed. */
static void *serve(void *arg) {
    Device *d = arg;
    unsigned char out[REPORT_LENGTH];
    int got = 0, waiting, unplugged = 0;
    double written = 0;
    struct stat st;
    while (still_open(d) && !(unplugged = stat(d->path, &st) != 0)) {
        struct pollfd p = {d->master, POLLIN, 0};
        if (poll(&p, 1, 50) > 0 && (p.revents & POLLIN) && read(d->master, out + got, 1) == 1 &&
            ++got == REPORT_LENGTH) {
            char name[4200];
            snprintf(name, sizeof name, "%s.out", d->path);
            FILE *f = fopen(name, "a");
            if (f) fprintf(f, "%02X %02X\n", out[0], out[1]), fclose(f);
            got = 0;
        }
        /* A report written lately may not have reached the slave's queue yet. */
        if (now() - written < 0.2 || ioctl(d->fd, FIONREAD, &waiting) != 0 || waiting > 0) continue;
        FILE *f = fopen(d->path, "r");
        unsigned int data;
        if (f && fscanf(f, "%2x", &data) == 1) {
            unsigned char report[REPORT_LENGTH] = {0, (unsigned char)data};
            if (write(d->master, report, REPORT_LENGTH) == REPORT_LENGTH) written = now();
        }
        if (f) fclose(f);
    }
    pthread_mutex_lock(&lock);
    Device **p = &devices;
    while (*p != d) p = &(*p)->next;
    *p = d->next;
    pthread_mutex_unlock(&lock);
    if (unplugged && still_open(d)) { /* every later read on the handle fails; Output reports written to it are lost */
        int gone = open("/dev/null", O_WRONLY);
        dup2(gone, d->fd);
        close(gone);
    }
    close(d->master);
    free(d);
    return NULL;
}

static MonoMethod *method(MonoClass *klass, const char *name, int params) {
    MonoMethod *m = NULL;
    for (; klass && !m; klass = mono_class_get_parent(klass))
        m = mono_class_get_method_from_name(klass, name, params);
    return m;
}

/* Calls a method without parameters on target; NULL when it throws. */
static MonoObject *call(MonoObject *target, const char *name) {
    MonoObject *exc = NULL;
    MonoObject *result = mono_runtime_invoke(method(mono_object_get_class(target), name, 0), target, NULL, &exc);
    return exc ? NULL : result;
}

/* Has Mono open the pty's slave, so that its FileStream accepts the handle; returns the descriptor. */
static intptr_t mono_open(const char *path, uint32_t share) {
    MonoClass *file = mono_class_from_name(mono_get_corlib(), "System.IO", "File");
    int mode = 3, access = 3; /* FileMode.Open, FileAccess.ReadWrite; FileShare has the values of the share mode */
    void *args[] = {mono_string_new(mono_domain_get(), path), &mode, &access, &share};
    MonoObject *exc = NULL;
    MonoObject *stream = mono_runtime_invoke(method(file, "Open", 4), NULL, args, &exc);
    MonoObject *handle = exc ? NULL : call(stream, "get_SafeFileHandle");
    MonoObject *fd = handle ? call(handle, "DangerousGetHandle") : NULL;
    if (!fd) return INVALID_HANDLE;
    call(handle, "SetHandleAsInvalid");
    return *(intptr_t *)mono_object_unbox(fd);
}

/* kernel32 */
intptr_t CreateFileA(const char *name, uint32_t access, uint32_t share, void *security, uint32_t disposition,
                     uint32_t flags, void *template_file) {
    struct stat st;
    if (!name || stat(name, &st) != 0) return INVALID_HANDLE;
    int master = posix_openpt(O_RDWR | O_NOCTTY);
    if (master < 0 || grantpt(master) != 0 || unlockpt(master) != 0) return INVALID_HANDLE;
    intptr_t fd = mono_open(ptsname(master), share);
    struct termios raw;
    if (fd == INVALID_HANDLE || tcgetattr(fd, &raw) != 0) {
        close(master);
        return INVALID_HANDLE;
    }
    cfmakeraw(&raw);
    tcsetattr(fd, TCSANOW, &raw);
    Device *d = calloc(1, sizeof *d);
    d->fd = fd;
    d->master = master;
    fstat(fd, &st);
    d->rdev = st.st_rdev;
    snprintf(d->path, sizeof d->path, "%s", name);
    pthread_mutex_lock(&lock);
    d->next = devices;
    devices = d;
    pthread_mutex_unlock(&lock);
    pthread_t thread;
    pthread_create(&thread, NULL, serve, d);
    pthread_detach(thread);
    return fd;
}

/* setupapi: a device information set is the sorted list of the device files' paths. */
typedef struct { int count; char **paths; } DeviceInfoSet;
typedef struct { uint32_t cbSize; GUID InterfaceClassGuid; uint32_t Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;

static int by_name(const void *a, const void *b) { return strcmp(*(char **)a, *(char **)b); }

void *SetupDiGetClassDevsA(const GUID *guid, const char *enumerator, void *parent, uint32_t flags) {
    DeviceInfoSet *set = calloc(1, sizeof *set);
    DIR *dir = opendir(folder());
    struct dirent *e;
    while (dir && (e = readdir(dir)))
        if (is_device_name(e->d_name)) {
            set->paths = realloc(set->paths, (set->count + 1) * sizeof *set->paths);
            asprintf(&set->paths[set->count++], "%s/%s", folder(), e->d_name);
        }
    if (dir) closedir(dir);
    qsort(set->paths, set->count, sizeof *set->paths, by_name);
    return set;
}

int SetupDiEnumDeviceInterfaces(DeviceInfoSet *set, void *info, const GUID *guid, uint32_t index,
                                SP_DEVICE_INTERFACE_DATA *data) {
    if (index >= (uint32_t)set->count) return 0;
    data->InterfaceClassGuid = *guid;
    data->Flags = 1; /* SPINT_ACTIVE */
    data->Reserved = index;
    return 1;
}

int SetupDiGetDeviceInterfaceDetailA(DeviceInfoSet *set, SP_DEVICE_INTERFACE_DATA *data, char *detail,
                                     uint32_t size, uint32_t *required, void *info) {
    const char *path = set->paths[data->Reserved];
    uint32_t needed = 4 + strlen(path) + 1; /* cbSize, then DevicePath */
    if (required) *required = needed;
    if (!detail || size < needed) return 0;
    strcpy(detail + 4, path);
    return 1;
}

int SetupDiDestroyDeviceInfoList(DeviceInfoSet *set) {
    for (int i = 0; i < set->count; i++) free(set->paths[i]);
    free(set->paths);
    free(set);
    return 1;
}

/* user32: the program handles no device notices, so none is posted; the handle is the filter's copy. */
void *RegisterDeviceNotificationA(void *window, const void *filter, uint32_t flags) {
    uint32_t size = *(const uint32_t *)filter;
    return memcpy(malloc(size), filter, size);
}

/* hid */
typedef struct { uint32_t Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct { uint16_t Usage, UsagePage, InputReportByteLength, OutputReportByteLength, Rest[28]; } HIDP_CAPS;

void HidD_GetHidGuid(GUID *guid) { *guid = hid_guid; }

int HidD_GetAttributes(intptr_t handle, HIDD_ATTRIBUTES *attributes) {
    Device *d = find(handle);
    unsigned int vendor, product;
    if (!d || sscanf(strrchr(d->path, '/') + 1, "%4x_%4x", &vendor, &product) != 2) return 0;
    attributes->VendorID = vendor;
    attributes->ProductID = product;
    attributes->VersionNumber = 0x0100;
    return 1;
}

int HidD_GetPreparsedData(intptr_t handle, HIDP_CAPS **data) {
    if (!find(handle)) return 0;
    *data = calloc(1, sizeof **data);
    (*data)->UsagePage = 0xFF00; /* vendor-defined */
    (*data)->Usage = 1;
    (*data)->InputReportByteLength = (*data)->OutputReportByteLength = REPORT_LENGTH;
    return 1;
}

int32_t HidP_GetCaps(HIDP_CAPS *data, HIDP_CAPS *caps) {
    *caps = *data;
    return 0x00110000; /* HIDP_STATUS_SUCCESS */
}

int HidD_FreePreparsedData(HIDP_CAPS *data) {
    free(data);
    return 1;
}

int HidD_GetNumInputBuffers(intptr_t handle, uint32_t *count) {
    if (!find(handle)) return 0;
    *count = 1;
    return 1;
}

int HidD_FlushQueue(intptr_t handle) { return find(handle) && tcflush(handle, TCIFLUSH) == 0; }
