/* Stand-in for the native CAN library (a device): the clock for QD_TimeStamp, and a CANopen
   object dictionary kept in memory. A written object reads back byte for byte; an object never
   written answers the CANopen abort code "object does not exist". */
#include <pthread.h>
#include <string.h>
#include "clock.h"

#define MAX_OBJECTS 1024
#define MAX_OBJECT_SIZE 1024
#define ABORT_NO_OBJECT 0x06020000
#define ABORT_TOO_LONG 0x06070012
#define ABORT_NO_MEMORY 0x05040005

struct sdo_object { int node, index, subIndex, length; unsigned char data[MAX_OBJECT_SIZE]; };

static struct sdo_object dictionary[MAX_OBJECTS];
static int objectCount;
static pthread_mutex_t dictionaryLock = PTHREAD_MUTEX_INITIALIZER;

static struct sdo_object *find(int node, int index, int subIndex)
{
    for (int i = 0; i < objectCount; i++)
        if (dictionary[i].node == node && dictionary[i].index == index && dictionary[i].subIndex == subIndex)
            return &dictionary[i];
    return 0;
}

double QD_TimeStamp(void)
{
    return clock_seconds();
}

int QD_ReadSDO(int node, int index, int subIndex, unsigned char *buffer, int bufferSize, int *bytesRead)
{
    int result = ABORT_NO_OBJECT;
    *bytesRead = 0;
    pthread_mutex_lock(&dictionaryLock);
    struct sdo_object *object = find(node, index, subIndex);
    if (object) {
        *bytesRead = object->length < bufferSize ? object->length : bufferSize;
        memcpy(buffer, object->data, *bytesRead);
        result = 0;
    }
    pthread_mutex_unlock(&dictionaryLock);
    return result;
}

int QD_WriteSDO(int node, int index, int subIndex, const unsigned char *data, int length)
{
    if (length < 0 || length > MAX_OBJECT_SIZE)
        return ABORT_TOO_LONG;
    int result = 0;
    pthread_mutex_lock(&dictionaryLock);
    struct sdo_object *object = find(node, index, subIndex);
    if (!object && objectCount < MAX_OBJECTS) {
        object = &dictionary[objectCount++];
        object->node = node;
        object->index = index;
        object->subIndex = subIndex;
    }
    if (object) {
        memcpy(object->data, data, length);
        object->length = length;
    } else {
        result = ABORT_NO_MEMORY;
    }
    pthread_mutex_unlock(&dictionaryLock);
    return result;
}
