/*
 * Stand-in for the camera maker's SDK, EDSDK.dll, and the camera behind it: a plain native
 * library (libEDSDK.so) with only the functions that DrateVo binds with Declare. It stands in
 * for a device, so its camera makes its own pictures: live view frames and photos are BMP images
 * that it draws, each one unlike the last. The environment variable EDSDK_CAMERAS tells how many
 * cameras are connected (1 when unset); 0 means none.
 * Error values other than the three that src/CameraControl.vb names are this stand-in's own.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum {
    ERR_OK = 0x00,
    ERR_DEVICE_NOT_FOUND = 0x80,
    ERR_DEVICE_BUSY = 0x81,
    ERR_NOT_INITIALIZED = 0x100,
    ERR_INVALID_HANDLE,
    ERR_INVALID_PARAMETER,
    ERR_SESSION_NOT_OPEN,
    ERR_SESSION_ALREADY_OPEN,
    ERR_NOT_SUPPORTED,
    ERR_FILE_OPEN,
    ERR_FILE_WRITE,
    ERR_OBJECT_NOT_READY
};

enum { PROP_SAVE_TO = 0xB, PROP_EVF_OUTPUT_DEVICE = 0x500, PROP_EVF_MODE = 0x501 };
enum { SAVE_TO_HOST = 2, EVF_OUTPUT_PC = 2 };
enum { OBJECT_EVENT_ALL = 0x200, OBJECT_EVENT_REQUEST_TRANSFER = 0x208 };
enum { COMMAND_TAKE_PICTURE = 0, MAX_CAMERAS = 4 };

/* Layouts follow the Structures of src/CameraControl.vb (Boolean is 4 bytes, strings 255). */
typedef struct { int32_t numberOfFreeClusters, bytesPerSector, reset; } EdsCapacity;
typedef struct { char szPortName[255], szDeviceDescription[255]; int32_t deviceSubType; } EdsDeviceInfo;
typedef struct { int32_t size, isFolder, groupID, option; char szFileName[255]; } EdsDirectoryItemInfo;

typedef int (*ObjectEventHandler)(int inEvent, void *inRef, void *inContext);
typedef int (*PropertyEventHandler)(int inEvent, int inPropertyID, int inParam, void *inContext);
typedef int (*StateEventHandler)(int inEvent, int inEventData, void *inContext);

typedef struct {
    int session_open, save_to, evf_mode, evf_output_device, frames, shots;
    EdsCapacity capacity;
    int object_event;
    ObjectEventHandler object_handler;
    void *object_context;
} Camera;

enum Kind { CAMERA_LIST, CAMERA, FILE_STREAM, MEMORY_STREAM, EVF_IMAGE, DIRECTORY_ITEM };

/* Every handle given out is one of these, kept in a list so that EdsRelease knows its own. */
typedef struct Object {
    enum Kind kind;
    struct Object *next, *stream; /* stream: the memory stream of a live view image ref */
    Camera *camera;
    FILE *file;
    unsigned char *data; /* memory stream contents, or the photo of a directory item */
    int length;
    char name[255];
} Object;

static int sdk_loaded;
static Camera cameras[MAX_CAMERAS];
static Object *objects;

static Object *make_object(enum Kind kind)
{
    Object *o = calloc(1, sizeof *o);
    o->kind = kind;
    o->next = objects;
    objects = o;
    return o;
}

static Object *find(void *ref, enum Kind kind)
{
    for (Object *o = objects; o; o = o->next)
        if (o == ref && o->kind == kind) return o;
    return NULL;
}

static int connected_cameras(void)
{
    const char *setting = getenv("EDSDK_CAMERAS");
    int count = setting ? atoi(setting) : 1;
    return count < 0 ? 0 : count > MAX_CAMERAS ? MAX_CAMERAS : count;
}

/* A camera handle whose session is open, or NULL with the error in *err. */
static Camera *session_camera(void *ref, int *err)
{
    Object *o = find(ref, CAMERA);
    *err = !o ? ERR_INVALID_HANDLE : !o->camera->session_open ? ERR_SESSION_NOT_OPEN : ERR_OK;
    return *err ? NULL : o->camera;
}

/* A 24-bit BMP of width x height; the pixel at (x, y) is colour(x, y, seed) as 0xRRGGBB. */
static unsigned char *draw_bmp(int width, int height, int seed, uint32_t (*colour)(int, int, int), int *length)
{
    int row = (width * 3 + 3) & ~3, size = 54 + row * height;
    unsigned char *bmp = calloc(1, size);
    uint32_t header[] = { size, 0, 54, 40, width, height, 1 | 24 << 16, 0, row * height, 2835, 2835, 0, 0 };
    bmp[0] = 'B';
    bmp[1] = 'M';
    memcpy(bmp + 2, header, sizeof header);
    for (int y = 0; y < height; y++)
        for (int x = 0; x < width; x++) {
            uint32_t c = colour(x, height - 1 - y, seed);
            unsigned char *p = bmp + 54 + y * row + x * 3;
            p[0] = c & 0xFF;
            p[1] = c >> 8 & 0xFF;
            p[2] = c >> 16 & 0xFF;
        }
    *length = size;
    return bmp;
}

/* Live view: a grey scene with a white bar that moves one step a frame. */
static uint32_t frame_colour(int x, int y, int frame)
{
    return (x + 4 * frame) % 160 < 16 ? 0xFFFFFF : 0x010101 * (64 + y);
}

/* A photo: stripes whose colour changes with each shot. */
static uint32_t photo_colour(int x, int y, int shot)
{
    static const uint32_t colours[] = { 0xC02020, 0x20A040, 0x2040C0, 0xD0A020 };
    return (x / 40 + y / 40) % 2 ? colours[shot % 4] : 0xF0F0F0;
}

int EdsInitializeSDK(void)
{
    sdk_loaded = 1;
    return ERR_OK;
}

int EdsTerminateSDK(void)
{
    if (!sdk_loaded) return ERR_NOT_INITIALIZED;
    sdk_loaded = 0;
    return ERR_OK;
}

int EdsGetCameraList(void **outCameraListRef)
{
    if (!sdk_loaded) return ERR_NOT_INITIALIZED;
    Object *list = make_object(CAMERA_LIST);
    list->length = connected_cameras();
    *outCameraListRef = list;
    return ERR_OK;
}

int EdsGetChildCount(void *inCameraListRef, int *outCount)
{
    Object *list = find(inCameraListRef, CAMERA_LIST);
    if (!list) return ERR_INVALID_HANDLE;
    *outCount = list->length;
    return ERR_OK;
}

int EdsGetChildAtIndex(void *inRef, int inIndex, void **outRef)
{
    Object *list = find(inRef, CAMERA_LIST);
    if (!list) return ERR_INVALID_HANDLE;
    if (inIndex < 0 || inIndex >= list->length) return ERR_INVALID_PARAMETER;
    Object *camera = make_object(CAMERA);
    camera->camera = &cameras[inIndex];
    *outRef = camera;
    return ERR_OK;
}

int EdsGetDeviceInfo(void *inCameraRef, EdsDeviceInfo *outDeviceInfo)
{
    Object *camera = find(inCameraRef, CAMERA);
    if (!camera) return ERR_INVALID_HANDLE;
    memset(outDeviceInfo, 0, sizeof *outDeviceInfo);
    snprintf(outDeviceInfo->szPortName, sizeof outDeviceInfo->szPortName, "usb:%d", (int)(camera->camera - cameras));
    strcpy(outDeviceInfo->szDeviceDescription, "Stand-in camera");
    outDeviceInfo->deviceSubType = 1;
    return ERR_OK;
}

int EdsRelease(void *inRef)
{
    for (Object **link = &objects; *link; link = &(*link)->next) {
        Object *o = *link;
        if (o != inRef) continue;
        *link = o->next;
        if (o->file) fclose(o->file);
        free(o->data);
        free(o);
        return ERR_OK;
    }
    return ERR_INVALID_HANDLE;
}

int EdsOpenSession(void *inCameraRef)
{
    Object *camera = find(inCameraRef, CAMERA);
    if (!camera) return ERR_INVALID_HANDLE;
    if (camera->camera->session_open) return ERR_SESSION_ALREADY_OPEN;
    camera->camera->session_open = 1;
    return ERR_OK;
}

int EdsCloseSession(void *inCameraRef)
{
    int err;
    Camera *camera = session_camera(inCameraRef, &err);
    if (camera) camera->session_open = 0;
    return err;
}

int EdsSetObjectEventHandler(void *inCameraRef, int inEvent, ObjectEventHandler inHandler, int inContext)
{
    Object *camera = find(inCameraRef, CAMERA);
    if (!camera) return ERR_INVALID_HANDLE;
    camera->camera->object_event = inEvent;
    camera->camera->object_handler = inHandler;
    camera->camera->object_context = (void *)(intptr_t)inContext;
    return ERR_OK;
}

/* This camera raises no property or state events, so those handlers are accepted and not kept. */
int EdsSetPropertyEventHandler(void *inCameraRef, int inEvent, PropertyEventHandler inHandler, int inContext)
{
    return find(inCameraRef, CAMERA) ? ERR_OK : ERR_INVALID_HANDLE;
}

int EdsSetCameraStateEventHandler(void *inCameraRef, int inEvent, StateEventHandler inHandler, int inContext)
{
    return find(inCameraRef, CAMERA) ? ERR_OK : ERR_INVALID_HANDLE;
}

int EdsSetPropertyData(void *inRef, int inPropertyID, int inParam, int inPropertySize, const void *inPropertyData)
{
    int err, value;
    Camera *camera = session_camera(inRef, &err);
    if (!camera) return err;
    if (inPropertySize != sizeof value || !inPropertyData) return ERR_INVALID_PARAMETER;
    memcpy(&value, inPropertyData, sizeof value);
    switch (inPropertyID) {
    case PROP_SAVE_TO: camera->save_to = value; break;
    case PROP_EVF_OUTPUT_DEVICE: camera->evf_output_device = value; break;
    case PROP_EVF_MODE: camera->evf_mode = value; break;
    default: return ERR_NOT_SUPPORTED;
    }
    return ERR_OK;
}

int EdsSetCapacity(void *inCameraRef, EdsCapacity inCapacity)
{
    int err;
    Camera *camera = session_camera(inCameraRef, &err);
    if (camera) camera->capacity = inCapacity;
    return err;
}

/* Takes a photo; while it is to be saved on the host, the host is asked at once to transfer it. */
int EdsSendCommand(void *inCameraRef, int inCommand, int inParam)
{
    int err;
    Camera *camera = session_camera(inCameraRef, &err);
    if (!camera) return err;
    if (inCommand != COMMAND_TAKE_PICTURE) return ERR_NOT_SUPPORTED;
    /* A photo for the host needs the free space that the host reported with EdsSetCapacity. */
    if (camera->save_to & SAVE_TO_HOST && !camera->capacity.numberOfFreeClusters) return ERR_DEVICE_BUSY;
    camera->shots++;
    if (!(camera->save_to & SAVE_TO_HOST)) return ERR_OK;
    Object *item = make_object(DIRECTORY_ITEM);
    item->data = draw_bmp(320, 240, camera->shots, photo_colour, &item->length);
    snprintf(item->name, sizeof item->name, "IMG_%04d.BMP", camera->shots);
    if (camera->object_handler && (camera->object_event == OBJECT_EVENT_ALL || camera->object_event == OBJECT_EVENT_REQUEST_TRANSFER))
        camera->object_handler(OBJECT_EVENT_REQUEST_TRANSFER, item, camera->object_context);
    return ERR_OK;
}

int EdsGetDirectoryItemInfo(void *inDirItemRef, EdsDirectoryItemInfo *outDirItemInfo)
{
    Object *item = find(inDirItemRef, DIRECTORY_ITEM);
    if (!item) return ERR_INVALID_HANDLE;
    memset(outDirItemInfo, 0, sizeof *outDirItemInfo);
    outDirItemInfo->size = item->length;
    strcpy(outDirItemInfo->szFileName, item->name);
    return ERR_OK;
}

/* Only the disposition and access that the control asks for: create or truncate, read and write. */
int EdsCreateFileStream(const char *inFileName, int inCreateDisposition, int inDesiredAccess, void **outStream)
{
    if (!inFileName || inCreateDisposition != 1 || inDesiredAccess != 2) return ERR_INVALID_PARAMETER;
    FILE *file = fopen(inFileName, "w+b");
    if (!file) return ERR_FILE_OPEN;
    Object *stream = make_object(FILE_STREAM);
    stream->file = file;
    *outStream = stream;
    return ERR_OK;
}

int EdsCreateMemoryStream(int inBufferSize, void **outStream)
{
    if (inBufferSize < 0) return ERR_INVALID_PARAMETER;
    Object *stream = make_object(MEMORY_STREAM);
    stream->data = calloc(1, inBufferSize ? inBufferSize : 1);
    stream->length = inBufferSize;
    *outStream = stream;
    return ERR_OK;
}

int EdsDownload(void *inDirItemRef, int inReadSize, void *outStream)
{
    Object *item = find(inDirItemRef, DIRECTORY_ITEM), *stream = find(outStream, FILE_STREAM);
    if (!item || !stream) return ERR_INVALID_HANDLE;
    if (inReadSize < 0 || inReadSize > item->length) return ERR_INVALID_PARAMETER;
    if (fwrite(item->data, 1, inReadSize, stream->file) != (size_t)inReadSize || fflush(stream->file))
        return ERR_FILE_WRITE;
    return ERR_OK;
}

int EdsDownloadComplete(void *inDirItemRef)
{
    return find(inDirItemRef, DIRECTORY_ITEM) ? ERR_OK : ERR_INVALID_HANDLE;
}

int EdsCreateEvfImageRef(void *inStreamRef, void **outEvfImageRef)
{
    Object *stream = find(inStreamRef, MEMORY_STREAM);
    if (!stream) return ERR_INVALID_HANDLE;
    Object *image = make_object(EVF_IMAGE);
    image->stream = stream;
    *outEvfImageRef = image;
    return ERR_OK;
}

/* Fills the image ref's memory stream with the next frame; only while the PC is the output. */
int EdsDownloadEvfImage(void *inCameraRef, void *inEvfImageRef)
{
    int err;
    Camera *camera = session_camera(inCameraRef, &err);
    Object *image = find(inEvfImageRef, EVF_IMAGE);
    if (!camera) return err;
    if (!image || !find(image->stream, MEMORY_STREAM)) return ERR_INVALID_HANDLE;
    if (!camera->evf_mode || !(camera->evf_output_device & EVF_OUTPUT_PC)) return ERR_OBJECT_NOT_READY;
    free(image->stream->data);
    image->stream->data = draw_bmp(160, 120, camera->frames++, frame_colour, &image->stream->length);
    return ERR_OK;
}

int EdsGetPointer(void *inStream, void **outPointer)
{
    Object *stream = find(inStream, MEMORY_STREAM);
    if (!stream) return ERR_INVALID_HANDLE;
    *outPointer = stream->data;
    return ERR_OK;
}

int EdsGetLength(void *inStreamRef, int32_t *outLength)
{
    Object *stream = find(inStreamRef, MEMORY_STREAM);
    if (!stream) return ERR_INVALID_HANDLE;
    *outLength = stream->length;
    return ERR_OK;
}
