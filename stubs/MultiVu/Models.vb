' Stand-in for the instrument's COM control program: one class per ProgId, with the calls only
' that model's instrument makes.
Imports System.Runtime.InteropServices

<ProgId("QD.MULTIVU.PPMS.1")>
Public Class Ppms : Inherits MultiVuInstrument
    ' The data channels with a meaning; any other channel answers its own number.
    Private Const TEMPERATURE_CHANNEL As Integer = 1, FIELD_CHANNEL As Integer = 2, PRESSURE_CHANNEL As Integer = 19

    Private Function ChannelValue(ByVal Channel As Integer) As Double
        Select Case Channel
            Case TEMPERATURE_CHANNEL : Return Temperature
            Case FIELD_CHANNEL : Return Field
            Case PRESSURE_CHANNEL : Return Pressure
            Case Else : Return Channel
        End Select
    End Function

    ' "flags,timestamp,value…": a value for each bit set in the flags of the group.
    Private Function DataReply(ByVal Flags As Integer, ByVal Group As Integer) As String
        Dim reply = Flags & "," & Format(DateTime.Now.TimeOfDay.TotalSeconds)
        For bit = 0 To 31
            If ((Flags >> bit) And 1) = 1 Then reply &= "," & Format(ChannelValue(Group * 32 + bit))
        Next
        Return reply
    End Function

    Public Function GetPpmsData(ByVal Flags As Integer, ByRef Data As Object, ByVal Mode As Integer, ByVal Group As Integer, ByVal Reserved As Integer) As Integer
        Data = DataReply(Flags, Group)
        Return 0
    End Function

    ' Answers the text commands in the comma-separated forms of the instrument; an unknown
    ' command answers 1 with the error text.
    Public Function SendPpmsCommand(ByVal Command As String, ByRef Reply As Object, ByRef ErrorReply As Object, ByVal Device As Integer, ByVal Timeout As Double) As Integer
        ErrorReply = ""
        Select Case Command
            Case "TEMP?" : Reply = String.Join(",", Format(Temperature), Format(TemperatureRate), TemperatureApproach)
            Case "FIELD?" : Reply = String.Join(",", Format(Field), Format(FieldRate), FieldApproach, FieldMode)
            Case "TEMPLIM?" : Reply = String.Join(",", Format(MAX_TEMPERATURE), Format(MIN_TEMPERATURE), Format(MAX_TEMPERATURE_RATE), Format(MIN_TEMPERATURE_RATE))
            ' In this stub the limits are the shared constants of MultiVuInstrument and are the
            ' same for every model, whereas real instruments differ by magnet.
            Case "$LIMITS? FIELD 1" : Reply = Format(-MAX_FIELD) & "," & Format(MAX_FIELD)
            Case "$LIMITS? FIELD 2" : Reply = Format(MIN_FIELD_RATE) & "," & Format(MAX_FIELD_RATE)
            Case Else
                Dim mask As Long
                If Command.StartsWith("GETDAT? ") AndAlso Long.TryParse(Command.Substring(8), mask) Then
                    Reply = DataReply(CInt(mask And &HFFFFFFFFL), 0)
                Else
                    Reply = ""
                    ErrorReply = "Unknown command: " & Command
                    Return 1
                End If
        End Select
        Return 0
    End Function
End Class

<ProgId("QD.MULTIVU.VERSALAB.1")>
Public Class VersaLab : Inherits MultiVuInstrument
    Public Function GetLastFieldSetpoint(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
        Return GetFieldSetpoints(Field, Rate, Approach, Mode)
    End Function
End Class

<ProgId("QD.MULTIVU.DYNACOOL.1")>
Public Class DynaCool : Inherits MultiVuInstrument
    Private ReadOnly Redirects As New Dictionary(Of String, UInteger())

    Public Function SetFunctionalLogger(ByVal ID As UInteger, ByVal FileAndPath As String) As Integer
        FunctionalLoggers(ID) = FileAndPath
        Return 0
    End Function

    Public Function RegisterRedirectEx(ByVal Key As UInteger, ByVal Monitor As Integer, ByVal SourceCOBID As UInteger, ByVal TargetCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
        Redirects(Key & "/" & Monitor) = New UInteger() {SourceCOBID, TargetCOBID, PIDBank}
        Return 0
    End Function

    ' Undoing a redirect that isn't there answers 1.
    Public Function UnRegisterRedirect(ByVal Key As UInteger, ByVal Monitor As Integer) As Integer
        Return If(Redirects.Remove(Key & "/" & Monitor), 0, 1)
    End Function
End Class

<ProgId("QD.MULTIVU.OPTICOOL.1")>
Public Class OptiCool : Inherits MultiVuInstrument
End Class

<ProgId("QD.MULTIVU.MPMS3.1")>
Public Class Mpms3 : Inherits MultiVuInstrument
    Public Function GetFieldLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        Return GetMagnetLimits(MaxField, MinRate, MaxRate)
    End Function

    Public Function GetChamberPressure(ByRef Pressure As Double, ByRef Units As Integer) As Integer
        Return GetPressure(Pressure, Units)
    End Function
End Class

' The classic magnetometer's program answers True or False, and settles as soon as it is set.
<ProgId("QD.MultiVu.MPMS.EDC.1")>
Public Class MpmsEdc : Inherits MultiVuInstrument
    ' The field mode (Oscillate 0, NoOvershoot 1, Hysteresis 2) is the approach of the field.
    Public Overloads Function SetField(ByVal Field As Double, ByVal Mode As Integer, ByVal Reserved As Integer) As Boolean
        Return SetField(Field, FieldRate, Mode, FieldMode) = 0
    End Function

    Public Overloads Function GetField() As Double
        Return Field
    End Function

    ''' <summary>
    ''' Answers 1 in this stub on every call, whereas a real magnet reports not stable while it is
    ''' still ramping toward a new set.
    ''' </summary>
    Public Function GetFieldStable() As Integer
        Return 1
    End Function

    Public Function SetTemp(ByVal Temperature As Double, ByVal Rate As Double) As Boolean
        Return SetTemperature(Temperature, Rate, TemperatureApproach) = 0
    End Function

    Public Function GetSysTemp() As Double
        Return Temperature
    End Function

    Public Function GetTempDone() As Integer
        Return 1
    End Function
End Class
