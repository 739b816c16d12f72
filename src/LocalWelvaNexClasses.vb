' Wraps a MultiVu COM automation server, created from a ProgID, behind the WelvaNexBase interface
' so callers can drive temperature, field, chamber, position and logging on several instrument
' kinds. QDInstSingleton picks a LocalWelvaNex subclass from a WelvaNexType, releasing the
' previous instance first, and hands out that object until the next switch. LocalWelvaNex forwards
' most calls late-bound: setters go through CallByName, and getters with outputs go through
' reflection InvokeMember, where a ParameterModifier marks which argument slots are by-reference
' so the server's values come back in the argument array. Subclasses rename or reshape calls where
' their server differs, and PPMS answers several getters by sending text queries and splitting
' comma-separated replies. The COM object is held until Release, which the singleton calls on the
' old instance when switching types.
Imports System.Reflection

' OLEException is thrown when the COM server cannot be created
Public Module LocalWelvaNexClasses
    Public Class OLEException : Inherits ApplicationException
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class


    ''' <summary>
    ''' Keeps at most one LocalWelvaNex in shared fields; Instance returns Nothing until
    ''' InstanceOfType has succeeded.
    ''' </summary>
    Public Class QDInstSingleton
        Private Shared ThisInstance As LocalWelvaNex
        Private Shared InstanceType As WelvaNexBase.WelvaNexType

        ''' <summary>
        ''' The held instance is released even when the same type is requested again, so every call
        ''' opens a fresh COM object. ThisInstance is cleared before CreateInstance runs, so if the
        ''' new constructor throws an OLEException the exception propagates and Instance then
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function InstanceOfType(ByVal InstrumentType As WelvaNexBase.WelvaNexType) As LocalWelvaNex
            ' Release the current instance
            If (Not ThisInstance Is Nothing) Then
                ThisInstance.Release()
            End If
            ThisInstance = Nothing

            ' InstanceType records the requested value, so an unmatched type is stored as
            ' requested even though a PPMS object is built for it.
            InstanceType = InstrumentType
            CreateInstance(InstrumentType)

            Return ThisInstance
        End Function
        Public Shared Function Instance() As LocalWelvaNex
            Return ThisInstance
        End Function

        ''' <summary>
        ''' Each constructor opens its own COM server, so a connection failure surfaces here as an
        ''' OLEException thrown from the New call.
        ''' </summary>
        Private Shared Sub CreateInstance(ByVal InstrumentType As WelvaNexBase.WelvaNexType)
            Select Case InstrumentType
                Case WelvaNexBase.WelvaNexType.PPMS
                    ThisInstance = New PPMS
                Case WelvaNexBase.WelvaNexType.DynaCool
                    ThisInstance = New DynaCool
                Case WelvaNexBase.WelvaNexType.VersaLab
                    ThisInstance = New VersaLab
                Case WelvaNexBase.WelvaNexType.SVSM
                    ThisInstance = New SVSM
                Case WelvaNexBase.WelvaNexType.OptiCool
                    ThisInstance = New OptiCool
                Case Else
                    ' default to PPMS
                    ThisInstance = New PPMS
            End Select
        End Sub

    End Class


    ''' <summary>
    ''' Base for the instrument classes: it owns the late-bound MultiVu object created in the
    ''' constructor and implements the WelvaNexBase calls by forwarding them under the same method
    ''' name. Subclasses override the calls their server names or shapes differently.
    ''' </summary>
    Public MustInherit Class LocalWelvaNex : Inherits WelvaNexBase

        ' COM object for MultiVu classis interface 
        Protected MultiVu As Object
        ''' <summary>
        ''' CInt of the chosen value becomes the first number after "LOG 0" in the command that
        ''' StartLogging builds.
        ''' </summary>
        Public Enum LogFileAction
            UseCurrentFile = 0
            CreateNewFileVersion = 1
            AppendToFile = 2
        End Enum
        REM / Define log all on page bitmask
        Protected Const LOG_ALL_ON_PAGE As UInteger = 4294967295UI

        ''' <summary>
        ''' Sets how many all-bits-set page masks StartLogging appends; PPMS raises it to 4, and the
        ''' other constructors set or keep 3.
        ''' </summary>
        Public Property NumLoggingPages As Integer = 3

        ''' <summary>
        ''' Used by both DynaCool's StartUserTemp and StopUserTemp, so the unregister call names the
        ''' same key as the register call.
        ''' </summary>
        Protected Const USER_TEMP_KEY As UInteger = 71339

        ''' <summary>
        ''' CreateObject treats classID as a COM ProgID; any failure is replaced by an OLEException
        ''' that carries only the ProgID, so the original error detail is lost.
        ''' </summary>
        Public Sub New(ByVal classID As String)
            MyBase.New()
            Try
                MultiVu = CreateObject(classID)
            Catch ex As Exception
                MultiVu = Nothing
                Throw New OLEException("Failed to connect to OLE server " & classID & ".")
            End Try
        End Sub

        ''' <summary>
        ''' CallByName late-binds on the COM object, and the server's return code passes through
        ''' after conversion to Integer.
        ''' </summary>
        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
            Return CallByName(MultiVu, "SetTemperature", CallType.Method, Temperature, Rate, Approach)
        End Function
        ''' <summary>
        ''' The caller's values seed args, both slots are flagged by-reference in one
        ''' ParameterModifier, and InvokeMember writes the server's outputs back into args, which
        ''' are then copied to the ByRef parameters. Without the flags the server's outputs would
        ''' not be copied back into args.
        ''' </summary>
        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
            Dim args As Object() = New Object(1) {Temperature, Status}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(2)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetTemperature", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Temperature = CDbl(args(0))
            Status = CInt(args(1))
            Return ret
        End Function

        ''' <summary>
        ''' The timestamp is taken after GetTemperature returns, so it trails the reading by the
        ''' duration of the COM call; if GetTemperature throws, no timestamp is set.
        ''' </summary>
        Public Function GetTemperatureEx(ByRef Temperature As Double, ByRef status As TemperatureStatus, ByRef timestamp As Double) As Integer
            Dim ret As Integer = GetTemperature(Temperature, status)
            timestamp = GetTimeStamp()
            Return ret
        End Function

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Return CallByName(MultiVu, "SetField", CallType.Method, Field, Rate, Approach, Mode)
        End Function
        ''' <summary>
        ''' Same by-reference pattern as GetTemperature, with field and status as the two outputs.
        ''' </summary>
        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
            Dim args As Object() = New Object(1) {Field, Status}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(2)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetField", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Field = CDbl(args(0))
            Status = CInt(args(1))
            Return ret
        End Function

        ''' <summary>
        ''' As with GetTemperatureEx, the timestamp is read only after the field call has returned.
        ''' </summary>
        Public Function GetFieldEx(ByRef Field As Double, ByRef Status As FieldStatus, ByRef timestamp As Double) As Integer
            Dim ret As Integer = GetField(Field, Status)
            timestamp = GetTimeStamp()
            Return ret
        End Function

        Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
            Return CallByName(MultiVu, "SetChamber", CallType.Method, Code)
        End Function
        ''' <summary>
        ''' There is a single output here, so the ParameterModifier has length 1.
        ''' </summary>
        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
            Dim args As Object() = New Object(0) {Status}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(1)}
            modifiers(0)(0) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetChamber", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Status = CInt(args(0))
            Return ret
        End Function

        ''' <summary>
        ''' The status is read first and the timestamp after it.
        ''' </summary>
        Public Function GetChamberEx(ByRef Status As ChamberStatus, ByRef timestamp As Double) As Integer
            Dim ret As Integer = GetChamber(Status)
            timestamp = GetTimeStamp()
            Return ret
        End Function

        ''' <summary>
        ''' Only a COMException is turned into the failure code 1; any other exception still
        ''' propagates to the caller.
        ''' </summary>
        Public Overrides Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
            Try
                Return CallByName(MultiVu, "SetPosition", CallType.Method, Axis, Position, Speed, Mode)
            Catch e As System.Runtime.InteropServices.COMException
                Return 1
            End Try
        End Function
        ''' <summary>
        ''' Axis goes in by value (flag False) while position and status are by reference. On a
        ''' COMException the result is 1, and Position and Status keep whatever the caller passed
        ''' in.
        ''' </summary>
        Public Overrides Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
            Dim result As Integer

            Try
                Dim args As Object() = New Object(2) {Axis, Position, Status}
                Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(3)}
                modifiers(0)(0) = False
                modifiers(0)(1) = True
                modifiers(0)(2) = True
                result = CInt(MultiVu.GetType().InvokeMember("GetPosition", System.Reflection.BindingFlags.InvokeMethod, _
                            Nothing, MultiVu, args, _
                            modifiers, Nothing, Nothing))
                Position = CDbl(args(1))
                Status = CInt(args(2))
            Catch e As System.Runtime.InteropServices.COMException
                result = 1
            End Try
            Return result
        End Function

        ''' <summary>
        ''' All three limits are pure outputs; the caller's values serve only as seeds for the
        ''' by-reference slots.
        ''' </summary>
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim args As Object() = New Object(2) {MaxField, MinRate, MaxRate}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(3)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetMagnetLimits", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            MaxField = CDbl(args(0))
            MinRate = CDbl(args(1))
            MaxRate = CDbl(args(2))
            Return ret
        End Function

        ''' <summary>
        ''' Four by-reference outputs, copied back in the order min temperature, max temperature,
        ''' min rate, max rate.
        ''' </summary>
        Public Overrides Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim args As Object() = New Object(3) {MinTemp, MaxTemp, MinRate, MaxRate}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(4)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            modifiers(0)(3) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetTempLimits", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            MinTemp = CDbl(args(0))
            MaxTemp = CDbl(args(1))
            MinRate = CDbl(args(2))
            MaxRate = CDbl(args(3))
            Return ret
        End Function

        ''' <summary>
        ''' Therm_Num selects the thermometer and is the only by-value slot. This is not an
        ''' override, so callers need a LocalWelvaNex reference to reach it.
        ''' </summary>
        Public Function GetDiagTemp(ByVal Therm_Num As Integer, ByRef Temperature As Double) As Integer
            Dim args As Object() = New Object(1) {Therm_Num, Temperature}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(2)}
            modifiers(0)(0) = False
            modifiers(0)(1) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetDiagTemp", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Temperature = CDbl(args(1))
            Return ret
        End Function

        ''' <summary>
        ''' Sends a text command to the server's SequenceMeasure method; the logging calls build
        ''' their LOG commands through it.
        ''' </summary>
        Protected Function SequenceMeasure(ByVal cmd As String) As Integer
            Return CallByName(MultiVu, "SequenceMeasure", CallType.Method, cmd)
        End Function

        ''' <summary>
        ''' Starts with one space, then adds a space and the all-bits-set mask for each page. For
        ''' example, NumPages 3 gives two spaces, then three masks separated by single spaces; zero
        ''' or a negative count leaves just the single space.
        ''' </summary>
        Private Function StartLoggingAllPagesString(ByVal NumPages As Integer) As String
            StartLoggingAllPagesString = " "
            For I = 1 To NumPages
                StartLoggingAllPagesString += " " & LOG_ALL_ON_PAGE
            Next

        End Function
        ''' <summary>
        ''' Builds LOG 0, the action code and the rate, then the page masks, then four single-quoted
        ''' strings. For example, AppendToFile at 2.5 s with three pages sends LOG 0 2 2.5, then the
        ''' masks, then the quoted file, title, comment and optional file; an empty optional file
        ''' still sends an empty quoted pair.
        ''' </summary>
        Public Overridable Sub StartLogging(ByVal LogRate_sec As Single, ByVal Action As LogFileAction, ByVal FilePathAndName As String, ByVal Title As String, ByVal Comment As String, Optional ByVal QMAPorQFUNCFilePathAndName As String = "")
            Me.SequenceMeasure("LOG 0 " & CInt(Action) & " " & LogRate_sec & Me.StartLoggingAllPagesString(Me.NumLoggingPages) & " '" _
                    & FilePathAndName & "' '" & Title & "' '" _
                    & Comment & "' '" & QMAPorQFUNCFilePathAndName & "'")
        End Sub
        ''' <summary>
        ''' Stops logging with LOG 1 and an empty quoted argument.
        ''' </summary>
        Public Sub StopLogging()
            Me.SequenceMeasure("LOG 1 ''")
        End Sub

        ''' <summary>
        ''' In the base class, both user-temperature calls return 1 without contacting the server;
        ''' only DynaCool overrides them.
        ''' </summary>
        Public Overridable Function StartUserTemp(ByVal ThermometerCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
            Return 1
        End Function
        Public Overridable Function StopUserTemp() As Integer
            Return 1
        End Function

        ''' <summary>
        ''' Same by-reference pattern as the other getters, with the third output returned as a
        ''' plain Integer.
        ''' </summary>
        Public Overrides Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
            Dim args As Object() = New Object(2) {Temperature, Rate, Approach}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(3)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetTemperatureSetpoints", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Temperature = CDbl(args(0))
            Rate = CDbl(args(1))
            Approach = CInt(args(2))
            Return ret
        End Function

        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
            Dim args As Object() = New Object(3) {Field, Rate, Approach, Mode}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(4)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            modifiers(0)(3) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetFieldSetpoints", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Field = CDbl(args(0))
            Rate = CDbl(args(1))
            Approach = CInt(args(2))
            Mode = CInt(args(3))
            Return ret
        End Function

        ''' <summary>
        ''' Overridable so PPMS can answer from a text query and SVSM from a differently named
        ''' server method.
        ''' </summary>
        Public Overridable Function GetPressure(ByRef pressure As Double, ByRef units As Integer) As Integer
            Dim args As Object() = New Object(1) {pressure, units}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(2)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetPressure", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            pressure = CDbl(args(0))
            units = CInt(args(1))
            Return ret
        End Function
        ''' <summary>
        ''' The timestamp follows the pressure call, as in the other Ex methods.
        ''' </summary>
        Public Overridable Function GetPressureEx(ByRef pressure As Double, ByRef units As Integer, ByRef timestamp As Double) As Integer
            Dim ret As Integer = GetPressure(pressure, units)
            timestamp = GetTimeStamp()
            Return ret
        End Function

        ''' <summary>
        ''' FinalReleaseComObject drops all runtime references to the COM object at once, and
        ''' MultiVu is then cleared so later calls fail. A second Release passes Nothing, which
        ''' throws inside the Try and is ignored.
        ''' </summary>
        Public Overrides Sub Release()
            Try
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(MultiVu)
                MultiVu = Nothing
            Catch ex As Exception
                ' do nothing
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Replaces several base getters with text queries through SendPPMSCommand, whose replies are
    ''' comma-separated fields. These getters ignore the command's return code and return 0 only if
    ''' every field they need parses.
    ''' </summary>
    Friend Class PPMS : Inherits LocalWelvaNex
        ' The separator of the fields in the instrument's text replies.
        Private Const COMMA As String = ","

        Public Sub New()
            MyBase.New("QD.MULTIVU.PPMS.1")
            ' Four pages instead of the default three, so StartLogging appends four masks.
            Me.NumLoggingPages = 4
        End Sub
        Public Overrides Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim reply As String = ""
            Dim EMPTY As String = ""
            Me.SendPPMSCommand("TEMPLIM?", reply, EMPTY, 0, 0)

            ' The outputs are set to NaN only after the query, so a short or unparsable reply
            ' leaves NaN in any output not yet filled; fields parsed before the failure keep their
            ' values.
            MinTemp = Double.NaN
            MaxTemp = Double.NaN
            MinRate = Double.NaN
            MaxRate = Double.NaN

            Try
                'Parse Reply
                MaxTemp = CDbl(Split(reply, COMMA)(0))
                ' The reply order is max temperature, min temperature, max rate, min rate; for
                ' example, "400,1.9,12,0.01" yields MaxTemp 400, MinTemp 1.9, MaxRate 12, MinRate
                ' 0.01.
                MinTemp = CDbl(Split(reply, COMMA)(1))
                MaxRate = CDbl(Split(reply, COMMA)(2))
                MinRate = CDbl(Split(reply, COMMA)(3))

                Return 0 'Success

            Catch ex As Exception
                Return 1 'Failure - Invalid Response
            End Try

        End Function

        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim reply1 As String = ""
            Dim reply2 As String = ""
            Dim EMPTY As String = ""

            MaxField = Double.NaN
            MinRate = Double.NaN
            MaxRate = Double.NaN

            ' Two separate queries are sent; their return codes are discarded, and only the parse
            ' below decides success.
            Me.SendPPMSCommand("$LIMITS? FIELD 1", reply1, EMPTY, 0, 0) 'Get limit on fastest setting
            Me.SendPPMSCommand("$LIMITS? FIELD 2", reply2, EMPTY, 0, 0) 'Get limits on slowest setting

            Try
                'Parse reply            
                MaxField = CDbl(Split(reply1, COMMA)(1))

                ' MaxField came from field 1 of the first reply, and the rate limits are fields 0
                ' and 1 of the second reply; a reply with too few fields raises inside the Try and
                ' returns 1.
                MinRate = CDbl(Split(reply2, COMMA)(0))
                MaxRate = CDbl(Split(reply2, COMMA)(1))

                Return 0 'Success

            Catch ex As Exception
                Return 1 'Failure - Invalid Response
            End Try

        End Function

        Public Overrides Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer

            Dim reply As String = ""
            Dim EMPTY As String = ""

            Me.SendPPMSCommand("TEMP?", reply, EMPTY, 0, 0)

            Temperature = Double.NaN
            Rate = Double.NaN
            ' -1 marks an approach that could not be parsed, unlike GetFieldSetpoints, which
            ' leaves 0.
            Approach = -1

            Try
                'Parse Reply
                Temperature = CDbl(Split(reply, COMMA)(0))
                ' The reply order is temperature, rate, approach, and each field is split out from
                ' the reply again.
                Rate = CDbl(Split(reply, COMMA)(1))
                Approach = CInt(Split(reply, COMMA)(2))

                Return 0 'Success

            Catch ex As Exception
                Return 1 'Failure - Invalid Response

            End Try

        End Function

        Public Overrides Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer ' implements GetPpmsData     

            'Input Flags
            Dim channelFlagsIn As Integer   'This variable will be set to a 32 bit signed integer value.
            'Each bit (0 thru 31) will be set to a value of 1 if data from the channel is to be extracted.
            Dim bstrComma As String = ""
            ' The reply string is wrapped in a BStrWrapper so it marshals as a BSTR; it is the
            ' only slot flagged by reference.
            Dim ValueString As System.Runtime.InteropServices.BStrWrapper = New System.Runtime.InteropServices.BStrWrapper(bstrComma)

            Dim modeIn As Integer
            If Fast Then
                modeIn = 1
            Else
                modeIn = 0
            End If

            'Get Group and Mode
            Dim ChannelGroup, BitIndex As Integer
            ' Channel 40 gives group 1 and bit 8, so the mask is 256; channel 70 gives group 2 and
            ' bit 6, so the mask is 64.
            If Channel > 63 Then
                ChannelGroup = 2
                BitIndex = (Channel - 64)
            ElseIf Channel > 31 Then
                ChannelGroup = 1
                BitIndex = (Channel - 32)
            Else
                ChannelGroup = 0
                BitIndex = Channel
            End If

            ' 2^31 does not fit in a signed Integer, so bit 31 is set by using Integer.MinValue,
            ' whose only set bit is the sign bit.
            If BitIndex = 31 Then
                channelFlagsIn = Integer.MinValue
            Else
                channelFlagsIn = CInt(2 ^ BitIndex)
            End If

            ' The slot order is mask, reply, mode, group and a trailing 0; the unflagged slots go
            ' in by value.
            Dim args As Object() = New Object(4) {channelFlagsIn, ValueString, modeIn, ChannelGroup, 0}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(5)}
            modifiers(0)(1) = True

            Dim tempresult As Integer = CInt(MultiVu.GetType().InvokeMember("GetPpmsData", System.Reflection.BindingFlags.InvokeMethod, _
                                        Nothing, MultiVu, args, modifiers, _
                                        Nothing, Nothing))

            ' The value is the third comma-separated field of the reply; a shorter or non-numeric
            ' reply gives NaN, and the server's return code is still returned.
            Try
                Result = CDbl(Split(CStr(args(1)), COMMA)(2))
            Catch ex As Exception
                Result = Double.NaN
            End Try

            Return tempresult
        End Function


        ''' <summary>
        ''' Both reply strings are wrapped as BSTRs and flagged by reference so the server can fill
        ''' them; the caller's initial strings only seed the wrappers, and Device and timeout go in
        ''' by value.
        ''' </summary>
        Public Overrides Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer

            Dim PpmsReplyWrapper As System.Runtime.InteropServices.BStrWrapper = New System.Runtime.InteropServices.BStrWrapper(PpmsReply)
            Dim ErrorReplyWrapper As System.Runtime.InteropServices.BStrWrapper = New System.Runtime.InteropServices.BStrWrapper(ErrorReply)

            Dim args As Object() = New Object(4) {PpmsCommand, PpmsReplyWrapper, ErrorReplyWrapper, Device, timeout}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(5)}
            modifiers(0)(1) = True
            modifiers(0)(2) = True

            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("SendPpmsCommand", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, modifiers, _
                        Nothing, Nothing))

            ' After InvokeMember, args holds the returned text in the wrapper slots, so CStr reads
            ' the server's replies.
            PpmsReply = CStr(args(1))
            ErrorReply = CStr(args(2))
            Return ret
        End Function

        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer

            Dim Reply As String = ""
            Dim EMPTY As String = ""

            Me.SendPPMSCommand("FIELD?", Reply, EMPTY, 0, 0)

            ' If parsing fails, Approach and Mode stay 0 and the unparsed numeric outputs stay
            ' NaN.
            Field = Double.NaN
            Rate = Double.NaN
            Approach = 0
            Mode = 0

            Try
                'ParseReply
                Field = CDbl(Split(Reply, COMMA)(0))
                ' The reply order is field, rate, approach, mode.
                Rate = CDbl(Split(Reply, COMMA)(1))
                Approach = CInt(Split(Reply, COMMA)(2))
                Mode = CInt(Split(Reply, COMMA)(3))

                Return 0 'Success

            Catch ex As Exception
                Return 1 'Failure - Invalid Response
            End Try

        End Function

        Public Overrides Function GetPressure(ByRef pressure As Double, ByRef units As Integer) As Integer
            Dim reply As String = ""
            Dim EMPTY As String = ""

            'Send Command
            Me.SendPPMSCommand("GETDAT? 524288", reply, EMPTY, 0, 0)

            ' Pressure is the third field of the GETDAT? reply; this override always reports units
            ' as 0.
            pressure = Double.NaN
            units = 0

            Try
                'Parse Return Value
                pressure = CDbl(Split(reply, COMMA)(2))

                Return 0 'Success
            Catch ex As Exception
                Return 1 'Failure - Status Failure
            End Try

        End Function
    End Class

    ''' <summary>
    ''' Differs from the base only in field mode handling and in which server methods report the
    ''' last setpoints.
    ''' </summary>
    Friend Class VersaLab : Inherits LocalWelvaNex
        Public Sub New()
            MyBase.New("QD.MULTIVU.VERSALAB.1")
            Me.NumLoggingPages = 3
        End Sub

        ''' <summary>
        ''' The substitution happens before the base call, so the server never receives Persistent
        ''' from this class.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If (Mode = FieldMode.Persistent) Then
                ' Imitate persistent by using driven
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
        ''' <summary>
        ''' Same by-reference pattern as the base, but against GetLastTempSetpoint; the third output
        ''' fills the parameter named mode, which the base calls Approach.
        ''' </summary>
        Public Overrides Function GetTemperatureSetpoints(ByRef temperature As Double, ByRef rate As Double, ByRef mode As Integer) As Integer
            Dim args As Object() = New Object(2) {temperature, rate, mode}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(3)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetLastTempSetpoint", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            temperature = CDbl(args(0))
            rate = CDbl(args(1))
            mode = CInt(args(2))
            Return ret
        End Function
        ''' <summary>
        ''' Reads the four by-reference outputs from GetLastFieldSetpoint instead of the base's
        ''' method name.
        ''' </summary>
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
            Dim args As Object() = New Object(3) {Field, Rate, Approach, Mode}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(4)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            modifiers(0)(3) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetLastFieldSetpoint", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            Field = CDbl(args(0))
            Rate = CDbl(args(1))
            Approach = CInt(args(2))
            Mode = CInt(args(3))
            Return ret
        End Function
    End Class

    Friend Class DynaCool : Inherits LocalWelvaNex

        Public Sub New()
            MyBase.New("QD.MULTIVU.DYNACOOL.1")
            NumLoggingPages = 3
        End Sub

        ''' <summary>
        ''' Same persistent-to-driven substitution as VersaLab.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If (Mode = FieldMode.Persistent) Then
                ' Imitate persistent by using driven
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function

        ''' <summary>
        ''' Right returns the whole string when it is shorter than three characters, so the empty
        ''' default never matches. A path ending in bas, in any letter case, registers functional
        ''' logger 1 and then blocks this thread for five seconds before the LOG command is sent.
        ''' </summary>
        Public Overrides Sub StartLogging(ByVal LogRate_sec As Single, ByVal Action As LogFileAction, ByVal FilePathAndName As String, ByVal Title As String, ByVal Comment As String, Optional ByVal QMAPorQFUNCFilePathAndName As String = "")
            If (Microsoft.VisualBasic.Right(QMAPorQFUNCFilePathAndName, 3).ToUpper() = "BAS") Then
                Me.SetFunctionalLogger(1, QMAPorQFUNCFilePathAndName)
                Threading.Thread.Sleep(5000)
            End If
            MyBase.StartLogging(LogRate_sec, Action, FilePathAndName, Title, Comment, QMAPorQFUNCFilePathAndName)
        End Sub
        ''' <summary>
        ''' The server's reply is converted to String; StartLogging discards it.
        ''' </summary>
        Private Function SetFunctionalLogger(ByVal ID As UInteger, ByVal QFuncFileAndPath As String) As String
            Return CallByName(MultiVu, "SetFunctionalLogger", CallType.Method, ID, QFuncFileAndPath)
        End Function
        ''' <summary>
        ''' Registers under USER_TEMP_KEY with monitor 0, passing the thermometer id twice and then
        ''' the PID bank; StopUserTemp unregisters the same key and monitor pair.
        ''' </summary>
        Public Overrides Function StartUserTemp(ByVal ThermometerCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
            Const TEMP_MONITOR As Integer = 0
            Return CallByName(MultiVu, "RegisterRedirectEx", CallType.Method, USER_TEMP_KEY, _
                                     TEMP_MONITOR, ThermometerCOBID, ThermometerCOBID, PIDBank)
        End Function
        Public Overrides Function StopUserTemp() As Integer
            Const TEMP_MONITOR As Integer = 0
            Return CallByName(MultiVu, "UnRegisterRedirect", CallType.Method, USER_TEMP_KEY, TEMP_MONITOR)
        End Function
    End Class

    ''' <summary>
    ''' Only the persistent-to-driven substitution differs from the base.
    ''' </summary>
    Friend Class OptiCool : Inherits LocalWelvaNex

        Public Sub New()
            MyBase.New("QD.MULTIVU.OPTICOOL.1")
            NumLoggingPages = 3
        End Sub

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If (Mode = FieldMode.Persistent) Then
                ' Imitate persistent by using driven
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
    End Class

    ''' <summary>
    ''' This server uses different method names and signatures, so the temperature and field calls
    ''' are rewritten and the chamber calls always fail. The constructor leaves NumLoggingPages at
    ''' its default of 3.
    ''' </summary>
    Friend Class MPMS : Inherits LocalWelvaNex

        ''' <summary>
        ''' Numeric codes sent as this server's field mode argument.
        ''' </summary>
        Private Enum MPMSFieldMode
            Oscillate = 0
            NoOvershoot = 1
            Hysteresis = 2
        End Enum

        Public Sub New()
            MyBase.New("QD.MultiVu.MPMS.EDC.1")
        End Sub

        ''' <summary>
        ''' Driven always becomes Hysteresis regardless of Approach; other modes follow Approach,
        ''' with Linear and any unknown approach mapped to NoOvershoot. Rate is not sent: the server
        ''' gets the field, the mode code and a fixed 1. Returns 0 only when the server's result
        ''' converts to True, and 1 on False or on any exception.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Dim FailureResponse As Integer = 1
            Dim ModeEnum As MPMSFieldMode
            Select Case Mode
                Case FieldMode.Driven
                    ModeEnum = MPMSFieldMode.Hysteresis
                Case Else
                    Select Case Approach
                        Case FieldApproach.Linear
                            ModeEnum = MPMSFieldMode.NoOvershoot
                        Case FieldApproach.NoOvershoot
                            ModeEnum = MPMSFieldMode.NoOvershoot
                        Case FieldApproach.Oscillate
                            ModeEnum = MPMSFieldMode.Oscillate
                        Case Else
                            ModeEnum = MPMSFieldMode.NoOvershoot
                    End Select
            End Select
            Try
                If (CBool(CallByName(MultiVu, "SetField", CallType.Method, Field, ModeEnum, 1))) Then
                    FailureResponse = 0
                End If
            Catch ex As Exception
            End Try
            Return FailureResponse
        End Function
        ''' <summary>
        ''' Field and stability come from two separate calls. A nonzero stability result is reported
        ''' as StablePersistent, anything else as MagnetUnknown; if the second call throws, Field is
        ''' already set but 1 is returned.
        ''' </summary>
        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
            Try
                Field = CDbl(CallByName(MultiVu, "GetField", CallType.Method))
                If (CallByName(MultiVu, "GetFieldStable", CallType.Method) <> 0) Then
                    Status = FieldStatus.StablePersistent
                Else
                    Status = FieldStatus.MagnetUnknown
                End If
            Catch ex As Exception
                Return 1
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Rate reaches the server, but Approach is ignored; the result is 0 only when SetTemp's
        ''' result converts to True.
        ''' </summary>
        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
            Dim FailureResponse As Integer = 1
            Try
                If (CBool(CallByName(MultiVu, "SetTemp", CallType.Method, Temperature, Rate))) Then
                    FailureResponse = 0
                End If
            Catch ex As Exception
            End Try
            Return FailureResponse
        End Function
        ''' <summary>
        ''' GetSysTemp supplies the value and GetTempDone the status; a nonzero result means Stable,
        ''' otherwise TemperatureUnknown.
        ''' </summary>
        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
            Try
                Temperature = CDbl(CallByName(MultiVu, "GetSysTemp", CallType.Method))
                If CallByName(MultiVu, "GetTempDone", CallType.Method) <> 0 Then
                    Status = TemperatureStatus.Stable
                Else
                    Status = TemperatureStatus.TemperatureUnknown
                End If
            Catch ex As Exception
                Return 1
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Chamber control is reported as failing with 1, and the server is not called.
        ''' </summary>
        Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
            Return 1
        End Function

        ''' <summary>
        ''' The status is still set to ChamberUnknown so the caller never sees a stale value.
        ''' </summary>
        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
            Status = ChamberStatus.ChamberUnknown
            Return 1
        End Function

        ''' <summary>
        ''' The chamber wait flag is forced to False because GetChamber here never reports a real
        ''' chamber state.
        ''' </summary>
        Public Overrides Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
            Return MyBase.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, False)
        End Function
    End Class

    ''' <summary>
    ''' Uses its own ProgID and maps the setpoint, limit and pressure getters onto that server's
    ''' method names.
    ''' </summary>
    Friend Class SVSM : Inherits LocalWelvaNex

        Public Sub New()
            MyBase.New("QD.MULTIVU.MPMS3.1")
            NumLoggingPages = 3
        End Sub
        Public Overrides Function GetTemperatureSetpoints(ByRef temperature As Double, ByRef rate As Double, ByRef mode As Integer) As Integer
            Dim args As Object() = New Object(2) {temperature, rate, mode}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(3)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetLastTempSetpoint", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            temperature = CDbl(args(0))
            rate = CDbl(args(1))
            mode = CInt(args(2))
            Return ret
        End Function
        ''' <summary>
        ''' Returns 1 without calling the server, leaving all four ByRef values as the caller passed
        ''' them.
        ''' </summary>
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
            Return 1
        End Function
        ''' <summary>
        ''' Same outputs and order as the base, read from GetFieldLimits.
        ''' </summary>
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim args As Object() = New Object(2) {MaxField, MinRate, MaxRate}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(3)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            modifiers(0)(2) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetFieldLimits", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            MaxField = CDbl(args(0))
            MinRate = CDbl(args(1))
            MaxRate = CDbl(args(2))
            Return ret
        End Function
        ''' <summary>
        ''' Same pressure and units outputs as the base, read from GetChamberPressure.
        ''' </summary>
        Public Overrides Function GetPressure(ByRef pressure As Double, ByRef units As Integer) As Integer
            Dim args As Object() = New Object(1) {pressure, units}
            Dim modifiers As ParameterModifier() = New ParameterModifier(0) {New ParameterModifier(2)}
            modifiers(0)(0) = True
            modifiers(0)(1) = True
            Dim ret As Integer = CInt(MultiVu.GetType().InvokeMember("GetChamberPressure", System.Reflection.BindingFlags.InvokeMethod, _
                        Nothing, MultiVu, args, _
                        modifiers, Nothing, Nothing))
            pressure = CDbl(args(0))
            units = CInt(args(1))
            Return ret
        End Function
    End Class
End Module
