Imports PelroZo.WelvaNex
Imports PelroZo.WelvaNex.WelvaNexBase

' Makes an instrument of the type named on the command line, local or with "remote HOST PORT"
' remote, sets a temperature and a field, waits for them and prints what it reads back.
Module Example
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 AndAlso Not (args.Length = 4 AndAlso args(1) = "remote") Then
            Console.Error.WriteLine("usage: Example.exe TYPE [remote HOST PORT]  (TYPE: PPMS, VersaLab, DynaCool, SVSM, OptiCool, MPMS)")
            Return 2
        End If
        Dim type = CType([Enum].Parse(GetType(WelvaNexType), args(0), True), WelvaNexType)
        Dim instrument = If(args.Length = 4, WelvaNexFactory.GetWelvaNex(type, True, args(2), CUShort(args(3))),
                            WelvaNexFactory.GetWelvaNex(type, False))
        Dim temperature, field As Double, temperatureStatus As TemperatureStatus, fieldStatus As FieldStatus
        instrument.SetTemperature(10, 5, TemperatureApproach.FastSettle)
        instrument.SetField(1000, 50, FieldApproach.Linear, FieldMode.Persistent)
        instrument.WaitFor(True, True, False, False, 0, 60)
        instrument.GetTemperature(temperature, temperatureStatus)
        instrument.GetField(field, fieldStatus)
        Console.WriteLine("{0}: set 10 K, read {1} K ({2})", type, temperature, instrument.TemperatureStatusString(temperatureStatus))
        Console.WriteLine("{0}: set 1000 Oe persistent, read {1} Oe ({2})", type, field, instrument.FieldStatusString(fieldStatus))
        instrument.Release()
        Return 0
    End Function
End Module
