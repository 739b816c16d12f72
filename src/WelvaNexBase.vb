' Defines the shared contract for driving an instrument's temperature, magnetic field, sample
' chamber and position, plus helpers every implementation inherits. Concrete classes implement the
' MustOverride getters and setters, and WaitFor polls those getters through WaitConditionReached
' until the requested statuses settle or the timer sets TimeoutReached. The optional calls have
' base versions that only set some outputs to NaN or empty and return 1. All typed SDO reads and
' writes funnel through the two overridable methods ReadSDO and WriteSDO, which call the object
' from QdCan.Instance().
Imports System.Timers

''' <summary>
''' Cannot be instantiated; callers hold a concrete subclass through this type, and any member added
''' as MustOverride must be implemented by every non-abstract subclass.
''' </summary>
Public MustInherit Class WelvaNexBase
    ' common enums across all instruments
    Public Enum WelvaNexType
        PPMS = 0
        VersaLab = 1
        DynaCool = 2
        SVSM = 3
        OptiCool = 4
        MPMS = 4121982
    End Enum

    Public Enum TemperatureApproach
        FastSettle = 0
        NoOvershoot = 1
    End Enum

    Public Enum FieldApproach
        Linear = 0
        NoOvershoot = 1
        Oscillate = 2
    End Enum

    Public Enum FieldMode
        Persistent = 0
        Driven = 1
    End Enum

    ''' <summary>
    ''' Status codes use the fixed range 0–15; the Unused entries fill the gaps so each named status
    ''' keeps its number, here and in the other status enums below, and the StatusString methods
    ''' turn every gap into "Other".
    ''' </summary>
    Public Enum TemperatureStatus
        TemperatureUnknown = 0
        Stable = 1
        Tracking = 2
        Unused3 = 3
        Unused4 = 4
        Near = 5
        Chasing = 6
        Filling = 7
        Unused8 = 8
        Unused9 = 9
        Standby = 10
        Unused11 = 11
        Unused12 = 12
        Disabled = 13
        ImpedanceNotFunction = 14
        TempFailure = 15
    End Enum

    Public Enum FieldStatus
        MagnetUnknown = 0
        StablePersistent = 1
        WarmingSwitch = 2
        CoolingSwitch = 3
        StableDriven = 4
        Iterating = 5
        Charging = 6
        Discharging = 7
        CurrentError = 8
        Unused9 = 9
        Unused10 = 10
        Unused11 = 11
        Unused12 = 12
        Unused13 = 13
        Unused14 = 14
        MagnetFailure = 15
    End Enum

    Public Enum ChamberStatus
        ChamberUnknown = 0
        PurgedAndSealed = 1
        VentedAndSealed = 2
        Sealed = 3
        Purging = 4
        Venting = 5
        PreHiVac = 6
        HighVac = 7
        PumpContinuous = 8
        VentContinuous = 9
        Unused10 = 10
        Unused11 = 11
        Unused12 = 12
        Unused13 = 13
        Unused14 = 14
        ChamberFailure = 15
    End Enum

    Public Enum ChamberCommand
        Seal = 0
        PurgeAndSeal = 1
        VentAndSeal = 2
        PumpContinuous = 3
        VentContinuous = 4
        HighVacuum = 5
    End Enum

    ''' <summary>
    ''' No explicit values, so MoveToPosition is 0, MoveToLimitAndDefinePosition 1 and
    ''' DefinePosition 2; reordering the members changes the numbers subclasses receive.
    ''' </summary>
    Public Enum PositionMode
        MoveToPosition
        MoveToLimitAndDefinePosition
        DefinePosition
    End Enum

    Public Enum PositionStatus
        PositionUnknown = 0
        AtTarget = 1
        Unused2 = 2
        Unused3 = 3
        Unused4 = 4
        Moving = 5
        Unused6 = 6
        Unused7 = 7
        AtLimitSwitch = 8
        AtIndexSwitch = 9
        Unused10 = 10
        Unused11 = 11
        Unused12 = 12
        Unused13 = 13
        Unused14 = 14
        PositionFailure = 15
    End Enum
    ''' <summary>
    ''' Cleared by WaitFor before it starts the timer, set by OnTimeoutTimerElapsed on the timer's
    ''' thread, and read by the WaitFor loop to end the wait early.
    ''' </summary>
    Protected TimeoutReached As Boolean
    ''' <summary>
    ''' Base version reports NaN and returns 1 whatever Channel and Fast are; a subclass must
    ''' override it to return a real reading.
    ''' </summary>
    Public Overridable Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
        Result = Double.NaN
        Return 1
    End Function

    ''' <summary>
    ''' The vector field and cryostat calls in their base versions report NaN and return 1, like
    ''' GetPPMSItem. Instruments that support them override them.
    ''' </summary>
    Public Overridable Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        Return 1
    End Function
    Public Overridable Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        Return 1
    End Function
    Public Overridable Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As FieldStatus) As Integer
        fieldX = Double.NaN
        fieldY = Double.NaN
        fieldZ = Double.NaN
        Return 1
    End Function
    Public Overridable Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As FieldStatus) As Integer
        fieldMag = Double.NaN
        theta = Double.NaN
        phi = Double.NaN
        Return 1
    End Function
    Public Overridable Function SetCryostat(ByVal Code As Integer) As Integer
        Return 1
    End Function
    Public Overridable Function GetCryostat(ByRef Status As Integer) As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Base version sends nothing: both replies become empty strings and it returns 1, ignoring
    ''' Device and timeout.
    ''' </summary>
    Public Overridable Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String,
                                                ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
        PpmsReply = ""
        ErrorReply = ""
        Return 1
    End Function

    ''' <summary>
    ''' WaitConditionReached polls GetTemperature, GetField, GetPosition and GetChamber, so each
    ''' must report a current status on every call, or WaitFor keeps waiting until its timeout
    ''' (forever when Timeout is 0).
    ''' </summary>
    Public MustOverride Sub Release()
    Public MustOverride Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
    Public MustOverride Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
    Public MustOverride Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
    Public MustOverride Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
    Public MustOverride Function SetChamber(ByVal Code As ChamberCommand) As Integer
    Public MustOverride Function GetChamber(ByRef Status As ChamberStatus) As Integer
    Public MustOverride Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
    Public MustOverride Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
    Public MustOverride Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
    Public MustOverride Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
    Public MustOverride Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
    Public MustOverride Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
    ''' <summary>
    ''' One timer per instance, reused by every WaitFor call; WithEvents lets the Handles clause on
    ''' OnTimeoutTimerElapsed receive its Elapsed event.
    ''' </summary>
    Protected WithEvents TimeoutTimer As New Timer
    ''' <summary>
    ''' Blocks the calling thread: arms a one-shot timer when Timeout (seconds) is nonzero, pauses 2
    ''' s, re-checks WaitConditionReached every 100 ms until it is true or the timer has fired,
    ''' stops the timer, then sleeps Delay seconds. It returns 0 both when the condition is met and
    ''' when the timeout ends the wait, so the return value does not tell them apart.
    ''' </summary>
    Public Overridable Function WaitFor(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean,
                                        ByVal Delay As Double, ByVal Timeout As Double) As Integer
        TimeoutReached = False
        ' Timeout 0 means no timer, so the loop runs until the condition holds. Example: Timeout
        ' 30 gives Interval 30000 ms; a negative Timeout makes the Interval setter throw
        ' ArgumentException.
        If Timeout <> 0 Then
            TimeoutTimer.AutoReset = False
            TimeoutTimer.Interval = Timeout * 1000
            TimeoutTimer.Start()
        End If
        ' The timer is already running, so this fixed pause counts toward the timeout; with
        ' Timeout 1 the timer fires during the pause and the loop exits after a single status
        ' check.
        Threading.Thread.Sleep(2000)
        Do Until WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
            If TimeoutReached Then Exit Do
            System.Threading.Thread.Sleep(100)
        Loop
        ' Stops a timer that has not yet fired so it cannot go off after the wait; TimeoutReached
        ' is cleared again on the next call.
        TimeoutTimer.Stop()
        ' Delay runs even after a timeout. CInt rounds to the nearest millisecond, e.g. Delay 1.5
        ' gives 1500 ms; a result of -1 sleeps indefinitely and other negatives make Sleep throw.
        System.Threading.Thread.Sleep(CInt(Delay * 1000))
        Return 0
    End Function

    ''' <summary>
    ''' True only when every requested check passes; with all four flags False no getter is called
    ''' and it returns True. Each requested getter still runs after an earlier check has failed.
    ''' </summary>
    Public Overridable Function WaitConditionReached _
        (ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
        Dim Field, Position, Temperature As Double
        ' One Integer receives each status in turn and is compared with the matching enum's values
        ' right after its own getter call.
        Dim Stat As Integer
        Dim ConditionNotReached As Boolean = False
        If WaitForTemperature Then
            ' The call's return code is not checked. Only the status decides the result.
            GetTemperature(Temperature, Stat)
            If Stat <> TemperatureStatus.Stable Then ConditionNotReached = True
        End If
        If WaitForField Then
            GetField(Field, Stat)
            ' The field counts as settled when holding in either persistent or driven mode; switch
            ' warming or cooling, iterating, charging, discharging and errors keep the wait going.
            If Stat <> FieldStatus.StablePersistent And Stat <> FieldStatus.StableDriven Then ConditionNotReached = True
        End If
        If WaitForPosition Then
            ' Only the axis named "Horizontal Rotator" is checked, whatever axis was moved;
            ' waiting on another axis requires overriding this method.
            GetPosition("Horizontal Rotator", Position, Stat)
            If Stat <> PositionStatus.AtTarget Then ConditionNotReached = True
        End If
        If WaitForChamber Then
            GetChamber(Stat)

            ' Six states count as settled: the three sealed states, high vacuum, and continuous
            ' pumping or venting. Unknown, Purging, Venting, PreHiVac, failure and unused codes
            ' keep polling, e.g. status 4 (Purging) waits until it becomes 1 (PurgedAndSealed).
            If _
                Stat <> ChamberStatus.PurgedAndSealed And Stat <> ChamberStatus.VentedAndSealed And
                Stat <> ChamberStatus.Sealed And Stat <> ChamberStatus.HighVac And Stat <> ChamberStatus.PumpContinuous And
                Stat <> ChamberStatus.VentContinuous Then ConditionNotReached = True
        End If
        Return (Not ConditionNotReached)
    End Function

    ''' <summary>
    ''' System.Timers raises Elapsed on a thread-pool thread, so this only sets the flag that the
    ''' blocked WaitFor loop reads.
    ''' </summary>
    Protected Sub OnTimeoutTimerElapsed(ByVal source As Object, ByVal e As ElapsedEventArgs) Handles TimeoutTimer.Elapsed
        TimeoutReached = True
    End Sub

    ''' <summary>
    ''' Maps a status to a display label; some labels differ from the member names (Filling gives
    ''' "Filling Pot"), and unused codes or any number outside the enum fall to "Other".
    ''' </summary>
    Public Overridable Function TemperatureStatusString(ByVal status As TemperatureStatus) As String
        Select Case status
            Case TemperatureStatus.TemperatureUnknown : Return "Unknown"
            Case TemperatureStatus.Stable : Return "Stable"
            Case TemperatureStatus.Tracking : Return "Tracking"
            Case TemperatureStatus.Near : Return "Near"
            Case TemperatureStatus.Chasing : Return "Chasing"
            Case TemperatureStatus.Filling : Return "Filling Pot"
            Case TemperatureStatus.Standby : Return "Standby"
            Case TemperatureStatus.Disabled : Return "Disabled"
            Case TemperatureStatus.ImpedanceNotFunction : Return "Impedance Failure"
            Case TemperatureStatus.TempFailure : Return "Failure"
            Case Else : Return "Other"
        End Select
    End Function

    ''' <summary>
    ''' StableDriven is shown as "Holding", the switch states reverse their word order, and unlisted
    ''' codes give "Other".
    ''' </summary>
    Public Overridable Function FieldStatusString(ByVal status As FieldStatus) As String
        Select Case status
            Case FieldStatus.MagnetUnknown : Return "Unknown"
            Case FieldStatus.StablePersistent : Return "Stable/Persistent"
            Case FieldStatus.WarmingSwitch : Return "Switch Warming"
            Case FieldStatus.CoolingSwitch : Return "Switch Cooling"
            Case FieldStatus.StableDriven : Return "Holding"
            Case FieldStatus.Iterating : Return "Iterating"
            Case FieldStatus.Charging : Return "Charging"
            Case FieldStatus.Discharging : Return "Discharging"
            Case FieldStatus.CurrentError : Return "Current Error"
            Case FieldStatus.MagnetFailure : Return "Failure"
            Case Else : Return "Other"
        End Select
    End Function

    ''' <summary>
    ''' PumpContinuous and VentContinuous read as "Pumping" and "Flooding", the purged and vented
    ''' states drop "and Sealed", and unlisted codes give "Other".
    ''' </summary>
    Public Overridable Function ChamberStatusString(ByVal status As ChamberStatus) As String
        Select Case status
            Case ChamberStatus.ChamberUnknown : Return "Unknown"
            Case ChamberStatus.PurgedAndSealed : Return "Purged"
            Case ChamberStatus.VentedAndSealed : Return "Vented"
            Case ChamberStatus.Sealed : Return "Sealed"
            Case ChamberStatus.Purging : Return "Purging"
            Case ChamberStatus.Venting : Return "Venting"
            Case ChamberStatus.PreHiVac : Return "Pre-High Vacuum"
            Case ChamberStatus.HighVac : Return "High Vacuum"
            Case ChamberStatus.PumpContinuous : Return "Pumping"
            Case ChamberStatus.VentContinuous : Return "Flooding"
            Case ChamberStatus.ChamberFailure : Return "Failure"
            Case Else : Return "Other"
        End Select
    End Function

    ''' <summary>
    ''' Returns whatever CANCOMM.QD_TimeStamp returns, via assignment to the function name, with no
    ''' conversion or caching.
    ''' </summary>
    Public Function GetTimeStamp() As Double
        GetTimeStamp = CANCOMM.QD_TimeStamp()
    End Function

#Region "SDO Communication"
    ''' <summary>
    ''' Every typed reader calls this overridable method, so a subclass override changes all of
    ''' them. Each call sets numberOfAttempts to 3 on the instance from QdCan.Instance(), replacing
    ''' any value set elsewhere, and returns the value as an untyped Object.
    ''' </summary>
    Public Overridable Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                        ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object
        Dim canInstance = QdCan.Instance() ' get the pointer to the QdCan singleton class instance

        canInstance.numberOfAttempts = 3

        Return canInstance.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
    End Function
    ''' <summary>
    ''' The typed readers convert the Object with VB conversion functions: a value outside the
    ''' target range throws OverflowException (e.g. 300 through ReadSDO_U8), one that cannot convert
    ''' throws InvalidCastException, and fractions are rounded for integer targets.
    ''' </summary>
    Public Function ReadSDO_S8(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                  ByVal sdSubIndex As Integer) As SByte
        Return CSByte(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S8))
    End Function
    Public Function ReadSDO_U8(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                  ByVal sdSubIndex As Integer) As Byte
        Return CByte(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U8))
    End Function
    Public Function ReadSDO_S16(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As Short
        Return CShort(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S16))
    End Function
    Public Function ReadSDO_U16(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As UInt16
        Return CUShort(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U16))
    End Function
    Public Function ReadSDO_S32(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As Integer
        Return CInt(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S32))
    End Function
    Public Function ReadSDO_U32(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As UInt32
        Return CUInt(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U32))
    End Function
    Public Function ReadSDO_S64(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As Long
        Return CLng(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S64))
    End Function
    Public Function ReadSDO_U64(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As UInt64
        Return CULng(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U64))
    End Function
    Public Function ReadSDO_F32(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As Single
        Return CSng(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.F32))
    End Function
    Public Function ReadSDO_F64(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As Double
        Return CDbl(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.F64))
    End Function
    Public Function ReadSDO_String(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As String
        Return CStr(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.STR))
    End Function
    ''' <summary>
    ''' Returns the Object with no conversion; its runtime type is whatever QdCan's ReadSDO gives
    ''' for TCanType.Bin.
    ''' </summary>
    Public Function ReadSDO_BIN(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                   ByVal sdSubIndex As Integer) As Object
        Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.Bin)
    End Function
    ''' <summary>
    ''' Mirrors ReadSDO: each typed writer below boxes its value and calls this overridable method
    ''' with the matching TCanType, and every call resets numberOfAttempts to 3 before writing.
    ''' Nothing is returned to report success.
    ''' </summary>
    Public Overridable Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                                    ByVal sdSubIndex As Integer, ByVal writeValue As Object, ByVal valType As TCanType)
        ' get the pointer to the QdCan singleton class instance
        Dim canInstance = QdCan.Instance()
        canInstance.numberOfAttempts = 3
        canInstance.WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, valType)
    End Sub
    Public Sub WriteSDO_S8(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                           ByVal sdSubIndex As Integer, ByVal writeValue As SByte)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S8)
    End Sub
    Public Sub WriteSDO_U8(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                           ByVal sdSubIndex As Integer, ByVal writeValue As Byte)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U8)
    End Sub
    Public Sub WriteSDO_S16(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As Short)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S16)
    End Sub
    Public Sub WriteSDO_U16(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As UInt16)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U16)
    End Sub
    Public Sub WriteSDO_S32(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As Integer)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S32)
    End Sub
    Public Sub WriteSDO_U32(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As UInt32)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U32)
    End Sub
    Public Sub WriteSDO_S64(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As Long)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S64)
    End Sub
    Public Sub WriteSDO_U64(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As UInt64)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U64)
    End Sub
    Public Sub WriteSDO_F32(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As Single)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.F32)
    End Sub
    Public Sub WriteSDO_F64(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                            ByVal sdSubIndex As Integer, ByVal writeValue As Double)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.F64)
    End Sub
    Public Sub WriteSDO_String(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                               ByVal sdSubIndex As Integer, ByVal writeValue As String)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.STR)
    End Sub
    Public Sub WriteSDO_BIN(ByVal nodeID As Integer, ByVal sdIndex As Integer,
                               ByVal sdSubIndex As Integer, ByVal writeValue As Object)
        WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.Bin)
    End Sub
#End Region

End Class
