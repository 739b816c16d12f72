Imports System.IO
Imports PelroZo.WelvaNex
Imports PelroZo.WelvaNex.LocalWelvaNexClasses
Imports PelroZo.WelvaNex.WelvaNexBase
Imports Xunit

' Local instruments, made as a caller makes them, over the control program's stand-in.
Public Class LocalTests
    ''' <summary>
    ''' Builds an instrument through the same factory call a caller uses, with False asking for a
    ''' local one. DirectCast throws InvalidCastException if the factory returns anything but a
    ''' LocalWelvaNex. That cast gives the tests local-only members such as WaitConditionReached and
    ''' StartLogging.
    ''' </summary>
    Friend Shared Function Local(ByVal type As WelvaNexType) As LocalWelvaNex
        Return DirectCast(WelvaNexFactory.GetWelvaNex(type, False), LocalWelvaNex)
    End Function

    ' A local instrument whose chamber never settles.
    Private Class VentingOptiCool : Inherits LocalWelvaNex
        ''' <summary>
        ''' The base constructor takes the program name. L11 shows that an unknown name makes it
        ''' throw OLEException naming the program, so this name has to be one the base accepts.
        ''' </summary>
        Public Sub New()
            MyBase.New("QD.MULTIVU.OPTICOOL.1")
        End Sub
        ''' <summary>
        ''' Always reports Venting with result 0, so a wait that includes the chamber can never be
        ''' met. WaitConditionBranches and WaitForEndsAtItsTimeout depend on that.
        ''' </summary>
        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
            Status = ChamberStatus.Venting
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Exists only so that L11 can watch construction with an unanswered program name throw.
    ''' </summary>
    Private Class NoProgram : Inherits LocalWelvaNex
        Public Sub New()
            MyBase.New("QD.MULTIVU.NOSUCHPROGRAM.1")
        End Sub
    End Class

    <Theory>
    <InlineData(WelvaNexType.PPMS)>
    <InlineData(WelvaNexType.VersaLab)>
    <InlineData(WelvaNexType.SVSM)>
    <InlineData(WelvaNexType.MPMS)>
    Public Sub L1_TemperatureSetReadSetpointsLimits(ByVal type As WelvaNexType)
        Dim inst = Local(type)
        ' Throughout these tests 0 is success and 1 is refusal.
        Assert.Equal(0, inst.SetTemperature(12.5, 3, TemperatureApproach.NoOvershoot))
        Dim t, rate, minT, maxT, minRate, maxRate, stamp As Double, status As TemperatureStatus, approach As Integer
        ' The set value is reported back at once as Stable, with no ramp, so a read made straight
        ' after the set sees 12.5. The timestamp only has to be positive.
        Assert.Equal(0, inst.GetTemperatureEx(t, status, stamp))
        Assert.Equal(12.5, t)
        Assert.Equal(TemperatureStatus.Stable, status)
        Assert.True(stamp > 0)
        ' The rate passed as the Integer 3 comes back as the Double 3.0.
        Assert.Equal(0, inst.GetTemperatureSetpoints(t, rate, approach))
        Assert.Equal({12.5, 3.0}, {t, rate})
        ' The classic magnetometer is never sent the approach.
        Assert.Equal(If(type = WelvaNexType.MPMS, 0, 1), approach)
        ' All four types report the same fixed limits, in the order minimum, maximum, minimum
        ' rate, maximum rate: 1.8 to 400 for temperature and 0.01 to 20 for rate.
        Assert.Equal(0, inst.GetTempLimits(minT, maxT, minRate, maxRate))
        Assert.Equal({1.8, 400.0, 0.01, 20.0}, {minT, maxT, minRate, maxRate})
    End Sub

    <Theory>
    <InlineData(WelvaNexType.PPMS)>
    <InlineData(WelvaNexType.VersaLab)>
    <InlineData(WelvaNexType.SVSM)>
    Public Sub L2_FieldSetReadSetpointsLimits(ByVal type As WelvaNexType)
        Dim inst = Local(type)
        ' The arguments are field, rate, approach and mode. Oscillate with Driven reads back as
        ' StableDriven.
        Assert.Equal(0, inst.SetField(5000, 50, FieldApproach.Oscillate, FieldMode.Driven))
        Dim f, rate, maxF, minRate, maxRate, stamp As Double, status As FieldStatus, approach, mode As Integer
        Assert.Equal(0, inst.GetFieldEx(f, status, stamp))
        Assert.Equal(5000.0, f)
        Assert.Equal(FieldStatus.StableDriven, status)
        If type = WelvaNexType.SVSM Then
            ' SVSM has no field setpoints: 1, and the outputs keep the caller's values.
            f = -1
            Assert.Equal(1, inst.GetFieldSetpoints(f, rate, approach, mode))
            Assert.Equal(-1.0, f)
        Else
            Assert.Equal(0, inst.GetFieldSetpoints(f, rate, approach, mode))
            ' For these types the setpoints echo as numbers: Oscillate reads as 2 and Driven as 1.
            ' PpmsRepliesLandInTheirOutputs shows NoOvershoot as 1 and Persistent as 0.
            Assert.Equal({5000.0, 50.0, 2, 1}, {f, rate, approach, mode})
        End If
        ' The magnet limits are a maximum of 90000 and rates from 1 to 200, the same for all three
        ' types.
        Assert.Equal(0, inst.GetMagnetLimits(maxF, minRate, maxRate))
        Assert.Equal({90000.0, 1.0, 200.0}, {maxF, minRate, maxRate})
    End Sub

    <Fact>
    Public Sub L3_ChamberSetReadAndStatusText()
        Dim inst = Local(WelvaNexType.DynaCool)
        Assert.Equal(0, inst.SetChamber(ChamberCommand.PurgeAndSeal))
        Dim status As ChamberStatus, stamp As Double
        Assert.Equal(0, inst.GetChamberEx(status, stamp))
        Assert.Equal(ChamberStatus.PurgedAndSealed, status)
        ' ChamberStatusString gives a display word that need not match the enum name:
        ' PurgedAndSealed reads as Purged, and in L10 VentContinuous reads as Flooding.
        Assert.Equal("Purged", inst.ChamberStatusString(status))
        Assert.True(stamp > 0)
    End Sub

    <Fact>
    Public Sub MpmsRefusesTheChamber()
        Dim inst = Local(WelvaNexType.MPMS)
        ' Status starts as Sealed, so the later check for ChamberUnknown proves that GetChamber
        ' overwrites its output when it refuses. GetFieldSetpoints on SVSM, by contrast, leaves
        ' its outputs alone.
        Dim status As ChamberStatus = ChamberStatus.Sealed
        Assert.Equal(1, inst.SetChamber(ChamberCommand.Seal))
        Assert.Equal(1, inst.GetChamber(status))
        Assert.Equal(ChamberStatus.ChamberUnknown, status)
    End Sub

    <Fact>
    Public Sub L4_PositionerSetAndRead()
        Dim inst = Local(WelvaNexType.PPMS)
        ' The positioner is named by a string, and the arguments are target 45, rate 5 and mode.
        ' It arrives at once and reports AtTarget.
        Assert.Equal(0, inst.SetPosition("Horizontal Rotator", 45, 5, PositionMode.MoveToPosition))
        Dim position As Double, status As PositionStatus
        Assert.Equal(0, inst.GetPosition("Horizontal Rotator", position, status))
        Assert.Equal(45.0, position)
        Assert.Equal(PositionStatus.AtTarget, status)
    End Sub

    <Fact>
    Public Sub L5_PpmsTextCommandsDataItemsAndPressure()
        Dim inst = Local(WelvaNexType.PPMS)
        inst.SetTemperature(77, 5, TemperatureApproach.FastSettle)
        Dim reply As String = "", errorReply As String = ""
        ' TEMP? replies with setpoint, rate and approach joined by commas. FastSettle goes as 0
        ' here, while NoOvershoot goes as 1 in the remote reply 9.5,1,1.
        Assert.Equal(0, inst.SendPPMSCommand("TEMP?", reply, errorReply, 0, 0))
        Assert.Equal("77,5,0", reply)
        ' An unknown command returns 1 and puts the command text into errorReply.
        Assert.Equal(1, inst.SendPPMSCommand("NOSUCH?", reply, errorReply, 0, 0))
        Assert.Contains("NOSUCH?", errorReply)
        Dim value, pressure As Double, units As Integer
        ' Item 1 reads the current temperature, 77 after the set above.
        Assert.Equal(0, inst.GetPPMSItem(1, value, False))
        Assert.Equal(77.0, value)
        ' HighVacuum is what sets the pressure GetPressure reports: 0.0001, against 0.01 after
        ' PumpContinuous in L6. The units output is not checked.
        inst.SetChamber(ChamberCommand.HighVacuum)
        Assert.Equal(0, inst.GetPressure(pressure, units))
        Assert.Equal(0.0001, pressure)
    End Sub

    ' Each channel lands on its group and bit: the value answered is the channel's own number.
    <Theory>
    <InlineData(31)>
    <InlineData(63)>
    <InlineData(95)>
    Public Sub GetPPMSItemDecodesGroupAndBit(ByVal channel As Integer)
        Dim value As Double
        ' The cases 31, 63 and 95 each sit one below a multiple of 32. If groups held 32 bits,
        ' each would be the top bit of a different group, and a wrong split would answer another
        ' number.
        Assert.Equal(0, Local(WelvaNexType.PPMS).GetPPMSItem(channel, value, True))
        Assert.Equal(CDbl(channel), value)
    End Sub

    ' The replies list their fields in the instrument's order, TEMPLIM? maximum first.
    <Fact>
    Public Sub PpmsRepliesLandInTheirOutputs()
        Dim inst = Local(WelvaNexType.PPMS)
        ' A negative field with Persistent is accepted on this type and reads back unchanged, with
        ' approach 1 and mode 0.
        inst.SetField(-250, 12, FieldApproach.NoOvershoot, FieldMode.Persistent)
        inst.SetTemperature(4.5, 0.5, TemperatureApproach.NoOvershoot)
        Dim a, b, c, d As Double, approach, mode As Integer
        Assert.Equal(0, inst.GetFieldSetpoints(a, b, approach, mode))
        Assert.Equal({-250.0, 12.0, 1, 0}, {a, b, approach, mode})
        Assert.Equal(0, inst.GetTemperatureSetpoints(a, b, approach))
        Assert.Equal({4.5, 0.5, 1}, {a, b, approach})
        ' The reply carries the maximum first, yet the outputs still come out minimum first, as
        ' 1.8 and then 400.
        Assert.Equal(0, inst.GetTempLimits(a, b, c, d))
        Assert.Equal({1.8, 400.0, 0.01, 20.0}, {a, b, c, d})
    End Sub

    <Theory>
    <InlineData(WelvaNexType.VersaLab)>
    <InlineData(WelvaNexType.DynaCool)>
    <InlineData(WelvaNexType.OptiCool)>
    Public Sub PersistentIsSentAsDriven(ByVal type As WelvaNexType)
        Dim inst = Local(type)
        ' Persistent is asked for, but both the stored mode and the field status come back as
        ' Driven. The result codes are not checked here.
        inst.SetField(1000, 10, FieldApproach.Linear, FieldMode.Persistent)
        Dim f, rate As Double, approach, mode As Integer, status As FieldStatus
        inst.GetFieldSetpoints(f, rate, approach, mode)
        inst.GetField(f, status)
        Assert.Equal(FieldMode.Driven, CType(mode, FieldMode))
        Assert.Equal(FieldStatus.StableDriven, status)
    End Sub

    ' Driven is always Hysteresis (2); otherwise Oscillate (0) or NoOvershoot (1) by approach.
    <Theory>
    <InlineData(FieldApproach.Oscillate, FieldMode.Persistent, 0)>
    <InlineData(FieldApproach.Linear, FieldMode.Persistent, 1)>
    <InlineData(FieldApproach.NoOvershoot, FieldMode.Persistent, 1)>
    <InlineData(FieldApproach.Oscillate, FieldMode.Driven, 2)>
    Public Sub MpmsFieldModeMapping(ByVal approach As FieldApproach, ByVal mode As FieldMode, ByVal mpmsMode As Integer)
        ' On this type each approach and mode pair collapses to one number: Driven gives 2
        ' whatever the approach, and Persistent gives 0 for Oscillate or 1 otherwise.
        Dim inst = Local(WelvaNexType.MPMS)
        Assert.Equal(0, inst.SetField(300, 10, approach, mode))
        Dim f, rate As Double, sentMode, unused As Integer, status As FieldStatus
        ' The mapped number comes back through the third output, the one other types use for
        ' approach, and the fourth output is not examined.
        inst.GetFieldSetpoints(f, rate, sentMode, unused)
        Assert.Equal(mpmsMode, sentMode)
        ' Whatever mode was sent, the field reads back as 300 with StablePersistent, even in the
        ' Driven case.
        Assert.Equal(0, inst.GetField(f, status))
        Assert.Equal({300.0, CDbl(FieldStatus.StablePersistent)}, {f, CDbl(status)})
    End Sub

    <Theory>
    <InlineData(WelvaNexType.VersaLab)>
    <InlineData(WelvaNexType.SVSM)>
    Public Sub L6_Pressure(ByVal type As WelvaNexType)
        Dim inst = Local(type)
        ' PumpContinuous leaves these types at a pressure of 0.01, and the units output is not
        ' checked.
        inst.SetChamber(ChamberCommand.PumpContinuous)
        Dim pressure, stamp As Double, units As Integer
        Assert.Equal(0, inst.GetPressureEx(pressure, units, stamp))
        Assert.Equal(0.01, pressure)
        Assert.True(stamp > 0)
    End Sub

    <Theory>
    <InlineData(WelvaNexType.PPMS, 4, "")>
    <InlineData(WelvaNexType.VersaLab, 3, "")>
    <InlineData(WelvaNexType.DynaCool, 3, "sequence.bas")>
    <InlineData(WelvaNexType.OptiCool, 3, "")>
    <InlineData(WelvaNexType.SVSM, 3, "")>
    <InlineData(WelvaNexType.MPMS, 3, "")>
    Public Sub L7_LoggingWritesTheDataFile(ByVal type As WelvaNexType, ByVal pages As Integer, ByVal functions As String)
        Dim inst = Local(type)
        ' A GUID name in the temp folder means no file exists there yet, and Finally deletes it
        ' even when an assert fails.
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".dat")
        Try
            ' The arguments are rate 1.5, file action, path, title, comment and function list. The
            ' file is read straight after the call, so the header must be on disk by the time
            ' StartLogging returns.
            inst.StartLogging(1.5F, LocalWelvaNex.LogFileAction.CreateNewFileVersion, file, "Run 7", "cooled", functions)
            Dim lines = IO.File.ReadAllLines(file)
            ' The header's first four lines are TITLE, COMMENT, RATE and PAGES, in that order.
            ' PAGES is 4 for PPMS and 3 for every other type.
            Assert.Equal({"TITLE,Run 7", "COMMENT,cooled", "RATE,1.5", "PAGES," & pages}, lines.Take(4).ToArray())
            ' Only a non-empty function list adds a FUNCTIONAL LOGGER 1 line, and it may appear
            ' anywhere in the file.
            If functions <> "" Then Assert.Contains("FUNCTIONAL LOGGER 1," & functions, lines)
            inst.StopLogging()
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub L8_UserThermometerOnDynaCoolOnly()
        Dim dynaCool = Local(WelvaNexType.DynaCool)
        ' Start followed by Stop succeeds once. A second Stop with nothing running returns 1, and
        ' PPMS refuses Start with 1.
        Assert.Equal(0, dynaCool.StartUserTemp(&H181, 2))
        Assert.Equal(0, dynaCool.StopUserTemp())
        Assert.Equal(1, dynaCool.StopUserTemp())
        Assert.Equal(1, Local(WelvaNexType.PPMS).StartUserTemp(&H181, 2))
    End Sub

    <Fact>
    Public Sub L9_DiagnosticThermometer()
        Dim inst = Local(WelvaNexType.OptiCool)
        inst.SetTemperature(10, 1, TemperatureApproach.FastSettle)
        Dim t As Double
        ' Thermometer 0 follows the temperature setpoint of 10, while thermometer 1 reads 45 here.
        Assert.Equal(0, inst.GetDiagTemp(0, t))
        Assert.Equal(10.0, t)
        Assert.Equal(0, inst.GetDiagTemp(1, t))
        Assert.Equal(45.0, t)
    End Sub

    <Fact>
    Public Sub L10_WaitForSettledStateAndStatusStrings()
        Dim inst = Local(WelvaNexType.DynaCool)
        inst.SetTemperature(20, 5, TemperatureApproach.FastSettle)
        inst.SetField(100, 5, FieldApproach.Linear, FieldMode.Driven)
        Dim watch = Stopwatch.StartNew()
        ' All four conditions are waited on, with delay 0.2 and timeout 30. The lower bound of 2.2
        ' seconds is the 2 seconds that remote WaitFor with delay 0 takes, plus this 0.2.
        Assert.Equal(0, inst.WaitFor(True, True, True, True, 0.2, 30))
        Assert.InRange(watch.Elapsed.TotalSeconds, 2.2, 10)
        Assert.Equal({"Stable", "Holding", "Flooding"},
                     {inst.TemperatureStatusString(TemperatureStatus.Stable), inst.FieldStatusString(FieldStatus.StableDriven),
                      inst.ChamberStatusString(ChamberStatus.VentContinuous)})
    End Sub

    <Fact>
    Public Sub WaitConditionBranches()
        Dim venting As New VentingOptiCool
        ' With no flag set, or with only the first three set, the wait is met. Adding the fourth,
        ' the chamber flag, fails because this instrument always reports Venting.
        Assert.True(venting.WaitConditionReached(False, False, False, False))
        Assert.True(venting.WaitConditionReached(True, True, True, False))
        Assert.False(venting.WaitConditionReached(True, True, True, True))
        ' The classic magnetometer's chamber is never waited for.
        Assert.True(Local(WelvaNexType.MPMS).WaitConditionReached(True, True, False, True))
    End Sub

    <Fact>
    Public Sub WaitForEndsAtItsTimeout()
        Dim watch = Stopwatch.StartNew()
        ' Only the chamber is waited for, and it never settles, yet the result is still 0. A
        ' timeout of 1 ends the wait without an error code, and the test allows 2 to 6 seconds for
        ' it.
        Assert.Equal(0, New VentingOptiCool().WaitFor(False, False, False, True, 0, 1))
        Assert.InRange(watch.Elapsed.TotalSeconds, 2, 6)
    End Sub

    <Fact>
    Public Sub L11_SingletonReplacesItsInstance()
        ' InstanceOfType both creates and holds the instrument, and Instance then returns the one
        ' most recently made.
        Dim first = QDInstSingleton.InstanceOfType(WelvaNexType.PPMS)
        first.SetTemperature(50, 1, TemperatureApproach.FastSettle)
        Assert.Same(first, QDInstSingleton.Instance())
        ' Asking for another type replaces the held instance rather than adding a second one.
        Dim second = QDInstSingleton.InstanceOfType(WelvaNexType.DynaCool)
        Assert.NotSame(first, second)
        Assert.Same(second, QDInstSingleton.Instance())
        Assert.Equal("DynaCool", second.GetType().Name)
        Dim t As Double, status As TemperatureStatus
        second.GetTemperature(t, status)
        ' The new instance reads 300, not the 50 set on the first, so no state carries over when
        ' the instance is replaced.
        Assert.Equal(300.0, t)
        ' The constructor itself throws OLEException naming the program, so a bad name fails at
        ' construction rather than at first use.
        Dim ex = Assert.Throws(Of OLEException)(Function() New NoProgram())
        Assert.Contains("QD.MULTIVU.NOSUCHPROGRAM.1", ex.Message)
    End Sub
End Class
