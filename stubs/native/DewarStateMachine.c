/* Stand-in for DewarStateMachine.dll, the dewar state machine: a chamber target that is set is
   reached at once and read back as the chamber status; pressures follow the chamber state. */
enum { SUCCESS, FAIL, INVALID_PARAMETER };
enum { CHAMBER_SUBSYSTEM, NUM_SUBSYSTEMS = 6 };
enum { CHAMBER_PRESSURE, DEWAR_PRESSURE, ANNULUS_PRESSURE, NUM_PRESSURE_SENSORS };
enum { SEAL, PURGE_SEAL, VENT_SEAL, PUMP, VENT, HIGH_VACUUM, NUM_SETTABLE_TARGETS };

/* The chamber status each target reaches (Sealed 3, PurgedAndSealed 1, VentedAndSealed 2,
   PumpContinuous 8, VentContinuous 9, HighVac 7) and the chamber pressure there, in torr. */
static const int reachedStatus[NUM_SETTABLE_TARGETS] = { 3, 1, 2, 8, 9, 7 };
static const float chamberPressure[NUM_SETTABLE_TARGETS] = { 5.0f, 5.0f, 760.0f, 0.01f, 760.0f, 0.0001f };
static int chamberTarget = SEAL;

int fnDewarCtrl_DiagGetStatus(int subsystem, int *status)
{
    if (subsystem < 0 || subsystem >= NUM_SUBSYSTEMS)
        return INVALID_PARAMETER;
    *status = subsystem == CHAMBER_SUBSYSTEM ? reachedStatus[chamberTarget] : 0;
    return SUCCESS;
}

int fnDewarCtrl_DiagGetPressure(int sensor, float *pressure)
{
    static const float otherPressures[] = { 0, 780.0f, 0.00001f };
    if (sensor < 0 || sensor >= NUM_PRESSURE_SENSORS)
        return INVALID_PARAMETER;
    *pressure = sensor == CHAMBER_PRESSURE ? chamberPressure[chamberTarget] : otherPressures[sensor];
    return SUCCESS;
}

int fnDewarCtrl_SetChamberTargetState(int target)
{
    if (target < 0 || target >= NUM_SETTABLE_TARGETS)
        return INVALID_PARAMETER;
    chamberTarget = target;
    return SUCCESS;
}
