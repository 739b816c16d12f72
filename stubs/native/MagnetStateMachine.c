/* Stand-in for MagnetStateMachine.dll, the magnet state machine: a field target that is set is
   reached at once and read back, persistent or holding as its end mode asks; limits are fixed
   device figures. */
#include "clock.h"

enum { SUCCESS, FAIL, INVALID_PARAMETER };
enum { FIELD_SUBSYSTEM, NUM_SUBSYSTEMS };
enum { STATUS_PERSISTENT = 1, STATUS_HOLDING = 4 };
#define END_MODE_PERSISTENT 0

static float field = 0.0f;
static int fieldStatus = STATUS_PERSISTENT;

int fnMagnetCtrl_DiagGetStatus(int subsystem, int *status, double *timeStamp)
{
    if (subsystem < 0 || subsystem >= NUM_SUBSYSTEMS)
        return INVALID_PARAMETER;
    *status = fieldStatus;
    *timeStamp = clock_seconds();
    return SUCCESS;
}

int fnMagnetCtrl_GetFieldReadback(float *readback, double *timeStamp)
{
    *readback = field;
    *timeStamp = clock_seconds();
    return SUCCESS;
}

int fnMagnetCtrl_SetFieldTarget(float target, float rate, unsigned char approachMode, unsigned char endMode, unsigned char driveMode)
{
    field = target;
    fieldStatus = endMode == END_MODE_PERSISTENT ? STATUS_PERSISTENT : STATUS_HOLDING;
    return SUCCESS;
}

int fnMagnetCtrl_GetLimits(float *maxSetPoint, float *maxRate, unsigned char *maxApproachMode, float *minSetPoint, float *minRate)
{
    *maxSetPoint = 90000.0f;
    *maxRate = 200.0f;
    *maxApproachMode = 2;
    *minSetPoint = -90000.0f;
    *minRate = 1.0f;
    return SUCCESS;
}
