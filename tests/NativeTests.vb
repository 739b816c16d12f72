Imports System.IO
Imports PelroZo.WelvaNex
Imports PelroZo.WelvaNex.WelvaNexBase
Imports Xunit

' The native stand-ins: SDO objects and timestamps through a local instrument, and the three
' state-machine interfaces.
Public Class NativeTests
    ''' <summary>
    ''' Every SDO and timestamp test here goes through a local PPMS instrument built by
    ''' LocalTests.Local.
    ''' </summary>
    Private Shared Function Ppms() As LocalWelvaNexClasses.LocalWelvaNex
        Return LocalTests.Local(WelvaNexType.PPMS)
    End Function

    <Fact>
    Public Sub L12_SdoRoundTripForEveryType()
        Dim inst = Ppms()
        ' Each value is written to its own subindex, 1 to 12, of one object, so a value stored
        ' under the wrong subindex shows up. So does one converted through the wrong type, since
        ' -5, 60000, 4000000000 and the 64-bit values survive only at their own signedness and
        ' width.
        inst.WriteSDO_S8(3, &H2100, 1, -5) : Assert.Equal(CSByte(-5), inst.ReadSDO_S8(3, &H2100, 1))
        inst.WriteSDO_U8(3, &H2100, 2, 200) : Assert.Equal(CByte(200), inst.ReadSDO_U8(3, &H2100, 2))
        inst.WriteSDO_S16(3, &H2100, 3, -300) : Assert.Equal(CShort(-300), inst.ReadSDO_S16(3, &H2100, 3))
        inst.WriteSDO_U16(3, &H2100, 4, 60000) : Assert.Equal(CUShort(60000), inst.ReadSDO_U16(3, &H2100, 4))
        inst.WriteSDO_S32(3, &H2100, 5, -70000) : Assert.Equal(-70000, inst.ReadSDO_S32(3, &H2100, 5))
        inst.WriteSDO_U32(3, &H2100, 6, 4000000000UI) : Assert.Equal(4000000000UI, inst.ReadSDO_U32(3, &H2100, 6))
        inst.WriteSDO_S64(3, &H2100, 7, -5000000000L) : Assert.Equal(-5000000000L, inst.ReadSDO_S64(3, &H2100, 7))
        inst.WriteSDO_U64(3, &H2100, 8, 10000000000000000000UL) : Assert.Equal(10000000000000000000UL, inst.ReadSDO_U64(3, &H2100, 8))
        inst.WriteSDO_F32(3, &H2100, 9, 1.25F) : Assert.Equal(1.25F, inst.ReadSDO_F32(3, &H2100, 9))
        inst.WriteSDO_F64(3, &H2100, 10, Math.PI) : Assert.Equal(Math.PI, inst.ReadSDO_F64(3, &H2100, 10))
        inst.WriteSDO_String(3, &H2100, 11, "Nb3Sn coil") : Assert.Equal("Nb3Sn coil", inst.ReadSDO_String(3, &H2100, 11))
        inst.WriteSDO_BIN(3, &H2100, 12, New Byte() {0, 255, 7}) : Assert.Equal(New Byte() {0, 255, 7}, inst.ReadSDO_BIN(3, &H2100, 12))
    End Sub

    <Fact>
    Public Sub UnknownObjectFailsAfterThreeAttempts()
        ' Node 9, object &H5FFF, subindex 99 was never written, so the read is retried and then
        ' throws CANException. Its message names the 3 attempts and the error code; the & operator
        ' turns the code into decimal text.
        Dim ex = Assert.Throws(Of CANException)(Function() Ppms().ReadSDO_U8(9, &H5FFF, 99))
        Assert.Contains("after 3 attempts", ex.Message)
        Assert.Contains("error code " & &H6020000, ex.Message)
    End Sub

    ' Each type's value travels as its little-endian bytes, at the edges of its range.
    <Theory>
    <InlineData(TCanType.S8, "-128", "80")>
    <InlineData(TCanType.U8, "255", "FF")>
    <InlineData(TCanType.S16, "-32768", "00-80")>
    <InlineData(TCanType.U16, "65535", "FF-FF")>
    <InlineData(TCanType.S32, "-2147483648", "00-00-00-80")>
    <InlineData(TCanType.U32, "4294967295", "FF-FF-FF-FF")>
    <InlineData(TCanType.S64, "-9223372036854775808", "00-00-00-00-00-00-00-80")>
    <InlineData(TCanType.U64, "18446744073709551615", "FF-FF-FF-FF-FF-FF-FF-FF")>
    <InlineData(TCanType.F32, "-2", "00-00-00-C0")>
    <InlineData(TCanType.F64, "0.5", "00-00-00-00-00-00-E0-3F")>
    <InlineData(TCanType.STR, "Ωk", "CE-A9-6B")>
    Public Sub ValuesTravelAsTheirBytes(ByVal type As TCanType, ByVal text As String, ByVal bytes As String)
        ' The array is indexed by the TCanType value, so the lookup relies on S8 to STR being 1 to
        ' 11. Object only fills slot 0.
        Dim clrType = {GetType(Object), GetType(SByte), GetType(Byte), GetType(Short), GetType(UShort), GetType(Integer), GetType(UInteger),
                       GetType(Long), GetType(ULong), GetType(Single), GetType(Double), GetType(String)}(type)
        ' InvariantCulture makes texts such as 0.5 parse the same in any locale. The cases sit at
        ' the minimum of each signed type and the maximum of each unsigned one.
        Dim value = Convert.ChangeType(text, clrType, Globalization.CultureInfo.InvariantCulture)
        Dim inst = Ppms()
        ' The type is passed twice, as subindex and as data type, so each case writes to its own
        ' entry of &H2200.
        inst.WriteSDO(4, &H2200, type, value, type)
        ' Reading the entry as raw bytes shows the stored layout, which is little-endian. So
        ' -32768 is 00-80, and 0.5 as a Double ends in E0-3F. The string is stored as UTF-8: two
        ' bytes for Ω and one for k.
        Assert.Equal(bytes, BitConverter.ToString(DirectCast(inst.ReadSDO_BIN(4, &H2200, type), Byte())))
        ' ReadSDO converts back and must return exactly the CLR type, not merely an equal value.
        Dim read = inst.ReadSDO(4, &H2200, type, type)
        Assert.IsType(clrType, read)
        Assert.Equal(value, read)
    End Sub

    <Fact>
    Public Sub TimestampsGrowFromCallToCall()
        Dim inst = Ppms()
        Dim value, t1, t2, t3, t4 As Double, units As Integer
        ' Nothing fills the status outputs the test ignores. The stamps must grow strictly across
        ' four back-to-back calls, so two quick calls may never share a stamp.
        inst.GetTemperatureEx(value, Nothing, t1)
        inst.GetFieldEx(value, Nothing, t2)
        inst.GetChamberEx(Nothing, t3)
        inst.GetPressureEx(value, units, t4)
        Assert.True(0 < t1 AndAlso t1 < t2 AndAlso t2 < t3 AndAlso t3 < t4, String.Join(" ", t1, t2, t3, t4))
    End Sub

    <Fact>
    Public Sub N1_TemperatureStateMachine()
        ' Using makes Dispose run, which MissingLibraryAndDispose shows unmaps the native library.
        Using temp As New QDTempStateMachineInterface
            ' Target 250.5, rate 2 and approach 1 are set. The target readback and the block
            ' thermometer both report 250.5 at once.
            Assert.Equal(0, temp.fnTempCtrl_SetTemperatureTarget(250.5F, 2.0F, 1))
            Dim target, rate, maxT, maxRate, minT, minRate As Single, approach, maxApproach As Byte
            Assert.Equal(0, temp.fnTempCtrl_GetTemperatureTarget(target, rate, approach))
            Assert.Equal({250.5F, 2.0F, 1.0F}, {target, rate, CSng(approach)})
            Dim status As QDTempStateMachineInterface.vi_tempstat_type
            Assert.Equal(0, temp.fnTempCtrl_GetTempControlStatus(status))
            Assert.Equal(QDTempStateMachineInterface.vi_tempstat_type.vi_stable_stat, status)
            ' The limits come in the order maximum, maximum rate, maximum approach, minimum,
            ' minimum rate, unlike GetTempLimits. The values match it: 1.8 to 400 and 0.01 to 20.
            Assert.Equal(0, temp.fnTempCtrl_GetTempLimits(maxT, maxRate, maxApproach, minT, minRate))
            Assert.Equal({400.0F, 20.0F, 1.0F, 1.8F, 0.01F}, {maxT, maxRate, CSng(maxApproach), minT, minRate})
            Assert.Equal(0, temp.fnTempCtrl_DiagGetTemperature(QDTempStateMachineInterface.vi_temp_therm_type.vi_block_thermometer, target))
            Assert.Equal(250.5F, target)
        End Using
    End Sub

    <Fact>
    Public Sub N2_MagnetStateMachine()
        Using magnet As New QDMagnetStateMachineInterface
            Assert.Equal(0, magnet.fnMagnetCtrl_SetFieldTarget(1500.0F, 10.0F, 0, 1, 0))
            Dim field, maxF, maxRate, minF, minRate As Single, stamp As Double, status As Integer, maxApproach As Byte
            ' Readback returns the target at once with a positive timestamp, and the field
            ' subsystem then reports STATUS_HOLDING.
            Assert.Equal(0, magnet.fnMagnetCtrl_GetFieldReadBack(field, stamp))
            Assert.Equal(1500.0F, field)
            Assert.True(stamp > 0)
            Assert.Equal(0, magnet.fnMagnetCtrl_DiagGetStatus(QDMagnetStateMachineInterface.vi_mag_subsystems_type.vi_field_subsys, status, stamp))
            Assert.Equal(QDMagnetStateMachineInterface.vi_magstat_type.STATUS_HOLDING, CType(status, QDMagnetStateMachineInterface.vi_magstat_type))
            ' The limits are symmetric, from -90000 to 90000, with rates from 1 to 200 and a
            ' maximum approach of 2.
            Assert.Equal(0, magnet.fnMagnetCtrl_GetLimits(maxF, maxRate, maxApproach, minF, minRate))
            Assert.Equal({90000.0F, 200.0F, 2.0F, -90000.0F, 1.0F}, {maxF, maxRate, CSng(maxApproach), minF, minRate})
        End Using
    End Sub

    <Fact>
    Public Sub N3_DewarStateMachine()
        Using dewar As New QDDewarStateMachineInterface
            Assert.Equal(0, dewar.fnDewarCtrl_SetChamberTargetState(QDDewarStateMachineInterface.vi_chamber_target_type.vi_highvac_chamber_target))
            Dim status As Integer, pressure As Single
            ' The chamber subsystem's status number equals ChamberStatus.HighVac, which is why the
            ' cast compares.
            Assert.Equal(0, dewar.fnDewarCtrl_DiagGetStatus(QDDewarStateMachineInterface.vi_dewar_subsystems_type.vi_chamber_subsys, status))
            Assert.Equal(ChamberStatus.HighVac, CType(status, ChamberStatus))
            ' The high-vacuum target leaves the chamber sensor at 0.0001, the same value
            ' GetPressure gives after HighVacuum.
            Assert.Equal(0, dewar.fnDewarCtrl_DiagGetPressure(QDDewarStateMachineInterface.vi_pressure_sensor_type.vi_chamber_pressure_sensor, pressure))
            Assert.Equal(0.0001F, pressure)
        End Using
    End Sub

    ' A library that isn't there gives DllNotFoundException; Dispose unmaps one that loaded.
    <Theory>
    <InlineData("TempStateMachine.dll")>
    <InlineData("MagnetStateMachine.dll")>
    <InlineData("DewarStateMachine.dll")>
    Public Sub MissingLibraryAndDispose(ByVal name As String)
        ' The CType on the magnet branch gives the inner If the common type QDStateMachineBase.
        ' The outer If can then widen the temperature machine to that type as well.
        Dim make As Func(Of QDStateMachineBase) =
            Function() If(name.StartsWith("Temp"), New QDTempStateMachineInterface,
                       If(name.StartsWith("Magnet"), CType(New QDMagnetStateMachineInterface, QDStateMachineBase), New QDDewarStateMachineInterface))
        ' The library is taken from the first LD_LIBRARY_PATH folder that holds it, and First
        ' throws if none does.
        Dim file = Environment.GetEnvironmentVariable("LD_LIBRARY_PATH").Split(":"c).
            Select(Function(folder) Path.Combine(folder, name)).First(AddressOf IO.File.Exists)
        ' Renaming hides the file so construction has to fail to load it. Finally puts it back
        ' even if the assert fails, or later tests would find no library.
        IO.File.Move(file, file & ".hidden")
        Try
            Assert.Throws(Of DllNotFoundException)(Function() make())
        Finally
            IO.File.Move(file & ".hidden", file)
        End Try
        ' After a successful load the library's name appears among the process's mapped files. It
        ' vanishes after Dispose only if no other live object still holds the same library.
        Dim machine = make()
        Assert.Contains(name, IO.File.ReadAllText("/proc/self/maps"))
        machine.Dispose()
        Assert.DoesNotContain(name, IO.File.ReadAllText("/proc/self/maps"))
    End Sub
End Class
