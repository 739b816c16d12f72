' Stand-in for the instrument's COM control program: the state every model shares, and the calls
' every local instrument makes. A set is reached at once and read back with a settled status.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Public MustInherit Class MultiVuInstrument
    ' Status numbers of the control program.
    Protected Const TEMPERATURE_STABLE As Integer = 1
    Protected Const FIELD_STABLE_PERSISTENT As Integer = 1
    Protected Const FIELD_STABLE_DRIVEN As Integer = 4
    Protected Const POSITION_AT_TARGET As Integer = 1
    Protected Const FIELD_MODE_DRIVEN As Integer = 1
    ' The caller's status enums arrive in the Object status slots and leave as numbers.
    ' The chamber status each chamber command reaches (Sealed, PurgedAndSealed, VentedAndSealed,
    ' PumpContinuous, VentContinuous, HighVac) and the chamber pressure there, in torr.
    Private Shared ReadOnly ReachedChamberStatus As Integer() = {3, 1, 2, 8, 9, 7}
    Private Shared ReadOnly ChamberPressure As Double() = {5.0, 5.0, 760.0, 0.01, 760.0, 0.0001}
    ' Fixed instrument figures.
    Protected Const MIN_TEMPERATURE As Double = 1.8, MAX_TEMPERATURE As Double = 400.0
    Protected Const MIN_TEMPERATURE_RATE As Double = 0.01, MAX_TEMPERATURE_RATE As Double = 20.0
    Protected Const MAX_FIELD As Double = 90000.0, MIN_FIELD_RATE As Double = 1.0, MAX_FIELD_RATE As Double = 200.0
    Private Shared ReadOnly DiagThermometers As Double() = {0, 45.0, 120.0}

    Protected Temperature As Double = 300.0, TemperatureRate As Double = 10.0, TemperatureApproach As Integer
    Protected Field As Double, FieldRate As Double = 100.0, FieldApproach As Integer, FieldMode As Integer
    Private ChamberCommand As Integer
    Private ReadOnly Positions As New Dictionary(Of String, Double)
    Protected ReadOnly FunctionalLoggers As New Dictionary(Of UInteger, String)
    Private LoggingTo As String

    Protected ReadOnly Property Pressure As Double
        Get
            Return ChamberPressure(ChamberCommand)
        End Get
    End Property

    Protected Shared Function Format(ByVal value As Double) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Any value is stored without checking it against the limits that GetTempLimits reports.
    ''' </summary>
    Public Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer
        Me.Temperature = Temperature
        TemperatureRate = Rate
        TemperatureApproach = Approach
        Return 0
    End Function

    Public Function GetTemperature(ByRef Temperature As Double, ByRef Status As Object) As Integer
        Temperature = Me.Temperature
        Status = TEMPERATURE_STABLE
        Return 0
    End Function

    Public Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer
        Me.Field = Field
        FieldRate = Rate
        FieldApproach = Approach
        FieldMode = Mode
        Return 0
    End Function

    Public Function GetField(ByRef Field As Double, ByRef Status As Object) As Integer
        Field = Me.Field
        Status = If(FieldMode = FIELD_MODE_DRIVEN, FIELD_STABLE_DRIVEN, FIELD_STABLE_PERSISTENT)
        Return 0
    End Function

    Public Function SetChamber(ByVal Code As Integer) As Integer
        If Code < 0 OrElse Code >= ReachedChamberStatus.Length Then Return 1
        ChamberCommand = Code
        Return 0
    End Function

    Public Function GetChamber(ByRef Status As Object) As Integer
        Status = ReachedChamberStatus(ChamberCommand)
        Return 0
    End Function

    ' Every mode ends with the axis standing at the position given.
    Public Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As Integer) As Integer
        Positions(Axis) = Position
        Return 0
    End Function

    Public Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As Object) As Integer
        Position = If(Positions.ContainsKey(Axis), Positions(Axis), 0.0)
        Status = POSITION_AT_TARGET
        Return 0
    End Function

    Public Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
        Temperature = Me.Temperature
        Rate = TemperatureRate
        Approach = TemperatureApproach
        Return 0
    End Function

    Public Function GetLastTempSetpoint(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
        Return GetTemperatureSetpoints(Temperature, Rate, Approach)
    End Function

    Public Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
        Field = Me.Field
        Rate = FieldRate
        Approach = FieldApproach
        Mode = FieldMode
        Return 0
    End Function

    Public Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        MinTemp = MIN_TEMPERATURE
        MaxTemp = MAX_TEMPERATURE
        MinRate = MIN_TEMPERATURE_RATE
        MaxRate = MAX_TEMPERATURE_RATE
        Return 0
    End Function

    Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        MaxField = MAX_FIELD
        MinRate = MIN_FIELD_RATE
        MaxRate = MAX_FIELD_RATE
        Return 0
    End Function

    Public Function GetPressure(ByRef Pressure As Double, ByRef Units As Integer) As Integer
        Pressure = Me.Pressure
        Units = 0
        Return 0
    End Function

    ' Thermometer 0 is the sample thermometer; the others are fixed figures.
    Public Function GetDiagTemp(ByVal ThermometerNumber As Integer, ByRef Temperature As Double) As Integer
        If ThermometerNumber < 0 OrElse ThermometerNumber >= DiagThermometers.Length Then Return 1
        Temperature = If(ThermometerNumber = 0, Me.Temperature, DiagThermometers(ThermometerNumber))
        Return 0
    End Function

    ' "LOG 0 action rate masks… 'file' 'title' 'comment' 'functions'" starts a data file with
    ' that title and comment; "LOG 1 ''" stops it. Anything else answers 1.
    Public Function SequenceMeasure(ByVal Command As String) As Integer
        Dim quoted = Regex.Matches(Command, "'([^']*)'")
        Dim words = Command.Split("'"c)(0).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length >= 4 AndAlso words(0) = "LOG" AndAlso words(1) = "0" AndAlso quoted.Count = 4 Then
            LoggingTo = quoted(0).Groups(1).Value
            Dim header As New List(Of String) From {
                "TITLE," & quoted(1).Groups(1).Value, "COMMENT," & quoted(2).Groups(1).Value,
                "RATE," & words(3), "PAGES," & (words.Length - 4)}
            If quoted(3).Groups(1).Value <> "" Then header.Add("FUNCTIONS," & quoted(3).Groups(1).Value)
            ' This stub writes only the header lines and no data rows follow, whereas a real
            ' sequence log keeps adding readings at the rate given.
            For Each logger In FunctionalLoggers
                header.Add("FUNCTIONAL LOGGER " & logger.Key & "," & logger.Value)
            Next
            ' Action 2 appends to the file; the others start it anew.
            If words(2) = "2" Then
                File.AppendAllLines(LoggingTo, header)
            Else
                File.WriteAllLines(LoggingTo, header)
            End If
            Return 0
        ElseIf words.Length = 2 AndAlso words(0) = "LOG" AndAlso words(1) = "1" AndAlso LoggingTo IsNot Nothing Then
            LoggingTo = Nothing
            Return 0
        End If
        Return 1
    End Function
End Class
