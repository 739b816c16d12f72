/* Stand-in for TempStateMachine.dll, the temperature state machine: a target that is set is
   reached at once and read back; limits are fixed device figures. */
#include "clock.h"

enum { SUCCESS, FAIL, INVALID_PARAMETER };
enum { BLOCK_THERMOMETER, NECK_THERMOMETER, HIGH_NECK_THERMOMETER, USER_THERMOMETER, NUM_THERMOMETERS };
#define STABLE_STATUS 6

static float targetTemperature = 300.0f, targetRate = 10.0f;
static unsigned char targetApproach = 0;

int fnTempCtrl_GetTemperatureReadback(float *temperature, double *timeStamp)
{
    *temperature = targetTemperature;
    *timeStamp = clock_seconds();
    return SUCCESS;
}

int fnTempCtrl_DiagGetTemperature(int thermometer, float *temperature)
{
    static const float neckTemperatures[] = { 0, 45.0f, 120.0f };
    if (thermometer < 0 || thermometer >= NUM_THERMOMETERS)
        return INVALID_PARAMETER;
    if (thermometer == NECK_THERMOMETER || thermometer == HIGH_NECK_THERMOMETER)
        *temperature = neckTemperatures[thermometer];
    else
        *temperature = targetTemperature;
    return SUCCESS;
}

int fnTempCtrl_GetTempControlStatus(int *status)
{
    *status = STABLE_STATUS;
    return SUCCESS;
}

int fnTempCtrl_GetTempLimits(float *maxSetPoint, float *maxRate, unsigned char *maxApproachMode, float *minSetPoint, float *minRate)
{
    *maxSetPoint = 400.0f;
    *maxRate = 20.0f;
    *maxApproachMode = 1;
    *minSetPoint = 1.8f;
    *minRate = 0.01f;
    return SUCCESS;
}

int fnTempCtrl_SetTemperatureTarget(float target, float rate, unsigned char approachMode)
{
    targetTemperature = target;
    targetRate = rate;
    targetApproach = approachMode;
    return SUCCESS;
}

int fnTempCtrl_GetTemperatureTarget(float *target, float *rate, unsigned char *approachMode)
{
    *target = targetTemperature;
    *rate = targetRate;
    *approachMode = targetApproach;
    return SUCCESS;
}
