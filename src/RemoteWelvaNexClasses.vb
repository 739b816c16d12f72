Imports System.IO
Imports System.Threading
Imports System.ServiceModel

Friend Module RemoteWelvaNexClasses
    ''' <summary>
    ''' Base for every remote instrument class. Each public instrument method forwards to Client. On
    ''' a CommunicationException it reconnects through
    ''' ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure and repeats the call once. On a
    ''' TimeoutException it wraps the error in WelvaNexCommException. Subclasses only choose the
    ''' instrument type and, for some, adjust the field mode.
    ''' </summary>
    Friend MustInherit Class RemoteWelvaNex
        Inherits WelvaNexBase

        ''' <summary>
        ''' Replaced on every reconnect, so each method must read Client again after reconnecting
        ''' rather than keep an earlier reference. Protected so subclasses can reach the live
        ''' channel.
        ''' </summary>
        Protected Client As RemoteWelvaNexClient

        ''' <summary>
        ''' The address, port and type are kept so that each reconnect can rebuild the endpoint and
        ''' send the instrument type again.
        ''' </summary>
        Dim _ipAddress As String
        Dim _portNum As UInt16
        Dim _InstrumentType As WelvaNexBase.WelvaNexType
        ''' <summary>
        ''' Default number of attempts for reconnects triggered by instrument calls. With
        ''' RETRY_DELAY that is 60 attempts of 1000 ms sleep each, so a dead server blocks the
        ''' caller for at least about 60 seconds before the exception.
        ''' </summary>
        Const NUM_RETRIES As Short = 60
        ''' <summary>
        ''' Milliseconds passed to Thread.Sleep after every failed attempt, including the last one
        ''' before the throw.
        ''' </summary>
        Const RETRY_DELAY As Integer = 1000
        Public Const EVENT_LOG_DIRECTORY = "C:\QDLogs\WelvaNex\"
        Public Const EVENT_LOG_FILENAME = "Event.log"
        Public Const EVENT_LOG_BACKUPFILENAME = "Event.bak"
        ''' <summary>
        ''' Compared in bytes against FileInfo.Length. Once the log is larger than 5,000,000 bytes
        ''' it is moved to the backup name, overwriting the previous backup, so one backup at most
        ''' is kept.
        ''' </summary>
        Public Const EVENT_LOG_MAX_LENGTH As Long = 5000000

        Sub New(ipAddress As String, portNum As UInt16, InstrumentType As WelvaNexType)
            ' The fields must be set before connecting, because GetEndpointAddress and the
            ' SetMultiVuType call inside the connect routine read them. If all attempts fail,
            ' WelvaNexCommException leaves the constructor and no instance is returned.
            _ipAddress = ipAddress
            _portNum = portNum
            _InstrumentType = InstrumentType
            ' Connect to instrument client. 3 tries to allow time for the backend to start up.
            ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetMultiVuType failed", False, 3)
        End Sub

        Private Function GetEndpointAddress() As EndpointAddress
            Return New EndpointAddress("net.tcp://" + _ipAddress + ":" + CStr(_portNum) + "/WelvaNexServer/Service/WelvaNexService")
        End Function

        ''' <summary>
        ''' Closes any old channel and then loops, building a fresh client and calling
        ''' SetMultiVuType until that call succeeds or the attempt limit is hit. Only
        ''' CommunicationException is retried, so any other exception type leaves on the first
        ''' attempt. The Integer result from SetMultiVuType is returned, but every caller here
        ''' discards it.
        ''' </summary>
        Private Function ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure(exMessage As String,
                                                                            LogFirstError As Boolean,
                                                                            Optional numberOfRetries As Short = NUM_RETRIES) As Integer
            If Client IsNot Nothing Then
                Try
                    ' Closing a faulted channel can throw; the error is swallowed so the reconnect
                    ' can still proceed.
                    Client.Close()
                Catch e As Exception
                End Try
            End If
            ' The constructor passes False so the first connection isn't logged as a reconnect;
            ' every instrument method passes True.
            If (LogFirstError) Then
                WriteErrorMessageToLog(exMessage & ". Attempting to reconnect.")
            End If
            ' Counts failed attempts; compared against numberOfRetries after each failure.
            Dim NumberOfTries As Short = 0
            While True
                Try
                    ' A new client is built on each attempt because an aborted channel cannot be
                    ' reused. The InstanceContext wraps a WelvaNexCallback because the client is
                    ' created with a callback context.
                    Client = New RemoteWelvaNexClient(
                        New InstanceContext(New WelvaNexCallback()),
                        New NetTcpBinding(SecurityMode.None),
                        GetEndpointAddress())

                    ' This is the first call that actually uses the channel, so an unreachable
                    ' server surfaces here as the CommunicationException caught below.
                    Dim returnValue As Integer = Client.SetMultiVuType(_InstrumentType)
                    WriteErrorMessageToLog("Connection to remote instrument server and MultiVu succeeded.")
                    Return returnValue
                Catch ex As CommunicationException
                    ' Abort, not Close, tears the failed channel down without a graceful exchange
                    ' with the server.
                    Client.Abort()
                    ' Shows the attempt as 1-based, so the first failure logs "Connection attempt
                    ' 1 of 60 failed."
                    WriteErrorMessageToLog("Connection attempt " & NumberOfTries + 1 & " of " & numberOfRetries & " failed.")
                    Thread.Sleep(RETRY_DELAY)
                    NumberOfTries += 1
                    ' Trace with numberOfRetries = 3: the counter becomes 1, 2, then 3, and at 3
                    ' the method throws after three attempts and three sleeps. A value of 0 still
                    ' makes one attempt, because the check follows the first failure.
                    If (NumberOfTries >= numberOfRetries) Then
                        WriteErrorMessageToLog("Failed to connect to remote instrument server or server failed to connect to MultiVu.")
                        ' The message comes from MakeExceptionMessage, and the inner exception is
                        ' the last CommunicationException.
                        Throw New WelvaNexCommException(MakeExceptionMessage(exMessage, numberOfRetries), ex)
                    End If
                End Try
            End While
            ' Should not get here.
        End Function

        ''' <summary>
        ''' Unlike the reconnect path, exceptions from Close are not caught here and reach the
        ''' caller.
        ''' </summary>
        Public Overrides Sub Release()
            Client.Close()
        End Sub

        ''' <summary>
        ''' For example, "SetField failed" and 60 give "SetField failed after 60 retries."
        ''' </summary>
        Private Function MakeExceptionMessage(messageStart As String, numberOfRetries As Short) As String
            Return messageStart & " after " & CStr(numberOfRetries) & " retries."
        End Function

        ''' <summary>
        ''' Rotates the log if it is too large, then appends one timestamped line. Every failure is
        ''' swallowed, so logging can never break connection handling.
        ''' </summary>
        Private Sub WriteErrorMessageToLog(msg As String)
            Dim streamWriter As StreamWriter = Nothing
            Dim LogTime As DateTime = DateTime.Now
            Dim EventLogFileName As String = EVENT_LOG_DIRECTORY & EVENT_LOG_FILENAME

            Try
                ' A rotation failure is ignored, and the write below then keeps appending to the
                ' oversized file.
                If (IO.File.Exists(EventLogFileName) AndAlso (New IO.FileInfo(EventLogFileName).Length > EVENT_LOG_MAX_LENGTH)) Then
                    My.Computer.FileSystem.MoveFile(EventLogFileName, EVENT_LOG_DIRECTORY & EVENT_LOG_BACKUPFILENAME, True)
                End If
            Catch ex As Exception
            End Try

            Try
                ' Created on demand so the StreamWriter below can open a file in a directory that
                ' might not exist yet.
                If Not IO.Directory.Exists(EVENT_LOG_DIRECTORY) Then
                    IO.Directory.CreateDirectory(EVENT_LOG_DIRECTORY)
                End If
                ' True opens in append mode, so earlier entries are kept.
                streamWriter = New StreamWriter(EventLogFileName, True)
                ' Formats "d" and "T" follow the current culture: short date, then long time, then
                ' the message.
                streamWriter.WriteLine(LogTime.ToString("d") & " " & LogTime.ToString("T") & ": " & msg)
                streamWriter.Close()
            Catch ex As Exception
                Try
                    ' Releases the file handle if the writer opened but WriteLine failed. The
                    ' null-conditional covers the case where the constructor itself threw.
                    streamWriter?.Close()
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Pattern shared by every forwarding method below. A retried call that fails again is not
        ''' caught by the sibling Catch clauses, so its CommunicationException or TimeoutException
        ''' reaches the caller unwrapped.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Try
                Return Client.SetField(Field, Rate, Approach, Mode)
            Catch queryEx As CommunicationException
                ' May block for the full retry period. If it never connects it throws
                ' WelvaNexCommException, and the retry on the next line is skipped.
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetField failed", True)
                Return Client.SetField(Field, Rate, Approach, Mode)
            Catch queryEx As TimeoutException
                ' A timeout is reported without reconnecting or repeating the command.
                Throw New WelvaNexCommException("SetField timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Same reconnect-and-retry-once handling as SetField, with the field given as X, Y and Z
        ''' components.
        ''' </summary>
        Public Overrides Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Try
                Return Client.SetFieldCartesian(fieldX, fieldY, fieldZ, Rate, Approach, Mode)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetFieldCartesian failed", True)
                Return Client.SetFieldCartesian(fieldX, fieldY, fieldZ, Rate, Approach, Mode)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SetFieldCartesian timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Same handling as SetField, with the field given as magnitude and two angles.
        ''' </summary>
        Public Overrides Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Try
                Return Client.SetFieldSpherical(fieldMag, theta, phi, Rate, Approach, Mode)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetFieldSpherical failed", True)
                Return Client.SetFieldSpherical(fieldMag, theta, phi, Rate, Approach, Mode)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SetFieldSpherical timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' The ByRef outputs are filled by whichever call succeeds; after a reconnect the retried
        ''' call supplies them.
        ''' </summary>
        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
            Try
                Return Client.GetField(Field, Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetField failed", True)
                Return Client.GetField(Field, Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetField timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Same as GetField, returning three Cartesian components through ByRef arguments.
        ''' </summary>
        Public Overrides Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As FieldStatus) As Integer
            Try
                Return Client.GetFieldCartesian(fieldX, fieldY, fieldZ, Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetFieldCartesian failed", True)
                Return Client.GetFieldCartesian(fieldX, fieldY, fieldZ, Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetFieldCartesian timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Same as GetField, returning magnitude and angles through ByRef arguments.
        ''' </summary>
        Public Overrides Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As FieldStatus) As Integer
            Try
                Return Client.GetFieldSpherical(fieldMag, theta, phi, Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetFieldSpherical failed", True)
                Return Client.GetFieldSpherical(fieldMag, theta, phi, Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetFieldSpherical timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Forwards the setpoint, rate and approach unchanged; no range checks are made on this
        ''' side.
        ''' </summary>
        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
            Try
                Return Client.SetTemperature(Temperature, Rate, Approach)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetTemperature failed", True)
                Return Client.SetTemperature(Temperature, Rate, Approach)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SetTemperature timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' The reading and status come back through ByRef arguments from the remote call.
        ''' </summary>
        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
            Try
                Return Client.GetTemperature(Temperature, Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetTemperature failed", True)
                Return Client.GetTemperature(Temperature, Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetTemperature timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' The chamber command code is sent as given, and the server's Integer result is returned.
        ''' </summary>
        Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
            Try
                Return Client.SetChamber(Code)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetChamber failed", True)
                Return Client.SetChamber(Code)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SetChamber timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Status is filled by the remote call; it is retried once after a reconnect.
        ''' </summary>
        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
            Try
                Return Client.GetChamber(Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetChamber failed", True)
                Return Client.GetChamber(Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetChamber timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Axis is passed as text exactly as received; it is not checked here.
        ''' </summary>
        Public Overrides Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
            Try
                Return Client.SetPosition(Axis, Position, Speed, Mode)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetPosition failed", True)
                Return Client.SetPosition(Axis, Position, Speed, Mode)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SetPosition timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Axis is an input, while Position and Status are outputs filled by the remote call.
        ''' </summary>
        Public Overrides Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
            Try
                Return Client.GetPosition(Axis, Position, Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetPosition failed", True)
                Return Client.GetPosition(Axis, Position, Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetPosition timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Takes a raw Integer code rather than an enumeration and passes it through unchanged.
        ''' </summary>
        Public Overrides Function SetCryostat(ByVal Code As Integer) As Integer
            Try
                Return Client.SetCryostat(Code)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetCryostat failed", True)
                Return Client.SetCryostat(Code)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SetCryostat timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Status comes back as a raw Integer from the server.
        ''' </summary>
        Public Overrides Function GetCryostat(ByRef Status As Integer) As Integer
            Try
                Return Client.GetCryostat(Status)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetCryostat failed", True)
                Return Client.GetCryostat(Status)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetCryostat timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Approach comes back as an Integer here, not as the TemperatureApproach type used by
        ''' SetTemperature.
        ''' </summary>
        Public Overrides Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
            Try
                Return Client.GetTemperatureSetpoints(Temperature, Rate, Approach)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetTemperatureSetpoints failed", True)
                Return Client.GetTemperatureSetpoints(Temperature, Rate, Approach)

            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetTemperatureSetpoints timed out.", queryEx)
            End Try

        End Function

        ''' <summary>
        ''' Approach and Mode come back as Integers, not as the enumeration types SetField accepts.
        ''' </summary>
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
            Try
                Return Client.GetFieldSetpoints(Field, Rate, Approach, Mode)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetFieldSetpoints failed", True)
                Return Client.GetFieldSetpoints(Field, Rate, Approach, Mode)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetFieldSetpoints timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Returns four limits through ByRef arguments in a single remote call.
        ''' </summary>
        Public Overrides Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Try
                Return Client.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetTempLimits failed", True)
                Return Client.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetTempLimits timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as GetTempLimits, returning the field maximum and rate bounds.
        ''' </summary>
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Try
                Return Client.GetMagnetLimits(MaxField, MinRate, MaxRate)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetMagnetLimits failed", True)
                Return Client.GetMagnetLimits(MaxField, MinRate, MaxRate)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetMagnetLimits timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' Channel and Fast are forwarded unchanged, and the value comes back through Result.
        ''' </summary>
        Public Overrides Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
            Try
                Return Client.GetPPMSItem(Channel, Result, Fast)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetPPMSItem failed", True)
                Return Client.GetPPMSItem(Channel, Result, Fast)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("GetPPMSItem timed out.", queryEx)
            End Try
        End Function

        ''' <summary>
        ''' The timeout argument is sent to the server as data and is separate from the channel
        ''' timeout that raises TimeoutException here.
        ''' </summary>
        Public Overrides Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer

            Try
                Return Client.SendPpmsCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SendPPMSCommand failed", True)
                Return Client.SendPpmsCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("SendPPMSCommand timed out.", queryEx)
            End Try

        End Function

        ''' <summary>
        ''' Returns the server's Boolean instead of a status code; the four flags choose which
        ''' conditions to wait for.
        ''' </summary>
        Public Overrides Function WaitConditionReached(WaitForTemperature As Boolean, WaitForField As Boolean, WaitForPosition As Boolean, WaitForChamber As Boolean) As Boolean

            Try
                Return Client.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("WaitConditionReached failed", True)
                Return Client.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("WaitConditionReached timed out.", queryEx)
            End Try

        End Function

        ''' <summary>
        ''' The CANFault catch must stay before the CommunicationException catch. FaultException
        ''' derives from CommunicationException, so in the other order a CAN fault would trigger a
        ''' reconnect instead of a CANException.
        ''' </summary>
        Public Overrides Function ReadSDO(nodeID As Integer, sdIndex As Integer, sdSubIndex As Integer, valType As TCanType) As Object
            Try
                Return Client.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
            Catch fault As FaultException(Of PelroZo.WelvaNexServer.CANFault)
                ' Only the fault message is carried into the CANException; the original exception
                ' is not attached.
                Throw New CANException(fault.Message)
            Catch queryEx As CommunicationException
                Call ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("ReadSDO failed", True)
                Return Client.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
            Catch queryEx As TimeoutException
                Throw New WelvaNexCommException("ReadSDO timed out.", queryEx)
            End Try

        End Function

        ''' <summary>
        ''' Throws on every call without touching Client, so remote writes are never sent.
        ''' </summary>
        Public Overrides Sub WriteSDO(nodeID As Integer, sdIndex As Integer, sdSubIndex As Integer, writeValue As Object, valType As TCanType)
            Throw New NotImplementedException("Write SDO funcionality is not available in remote mode.")
        End Sub
    End Class

    ''' <summary>
    ''' Only sets the instrument type. SetField and the other methods are inherited, so the
    ''' Persistent mode is passed through unchanged.
    ''' </summary>
    Friend Class RemotePPMS
        Inherits RemoteWelvaNex
        Public Sub New(ipAddress As String, portNum As UInt16)
            MyBase.New(ipAddress, portNum, WelvaNexType.PPMS)
        End Sub
    End Class

    Friend Class RemoteVersaLab
        Inherits RemoteWelvaNex
        Public Sub New(ipAddress As String, portNum As UInt16)
            MyBase.New(ipAddress, portNum, WelvaNexType.VersaLab)
        End Sub

        ''' <summary>
        ''' Any Persistent request is sent to the server as Driven. Other modes pass unchanged;
        ''' SetFieldCartesian and SetFieldSpherical are not overridden and keep the caller's mode.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If Mode = FieldMode.Persistent Then
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
    End Class

    Friend Class RemoteDynaCool
        Inherits RemoteWelvaNex
        Public Sub New(ipAddress As String, portNum As UInt16)
            MyBase.New(ipAddress, portNum, WelvaNexType.DynaCool)
        End Sub

        ''' <summary>
        ''' Same Persistent-to-Driven replacement as RemoteVersaLab, applied only to SetField.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If Mode = FieldMode.Persistent Then
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
    End Class

    ''' <summary>
    ''' Replaces Persistent with Driven in all three field setters, not just SetField.
    ''' </summary>
    Friend Class RemoteOptiCool
        Inherits RemoteWelvaNex
        Public Sub New(ipAddress As String, portNum As UInt16)
            MyBase.New(ipAddress, portNum, WelvaNexType.OptiCool)
        End Sub

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If Mode = FieldMode.Persistent Then
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function

        Public Overrides Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If Mode = FieldMode.Persistent Then
                Mode = FieldMode.Driven
            End If

            Return MyBase.SetFieldCartesian(fieldX, fieldY, fieldZ, Rate, Approach, Mode)
        End Function

        Public Overrides Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            If Mode = FieldMode.Persistent Then
                Mode = FieldMode.Driven
            End If
            Return MyBase.SetFieldSpherical(fieldMag,
                                            theta,
                                            phi,
                                            Rate,
                                            Approach,
                                            Mode)
        End Function
    End Class

    ''' <summary>
    ''' Only supplies the SVSM type; all behavior is inherited.
    ''' </summary>
    Friend Class RemoteSVSM
        Inherits RemoteWelvaNex
        Public Sub New(ipAddress As String, portNum As UInt16)
            MyBase.New(ipAddress, portNum, WelvaNexType.SVSM)
        End Sub
    End Class

    ''' <summary>
    ''' Only supplies the MPMS type; all behavior is inherited.
    ''' </summary>
    Friend Class RemoteMPMS
        Inherits RemoteWelvaNex
        Public Sub New(ipAddress As String, portNum As UInt16)
            MyBase.New(ipAddress, portNum, WelvaNexType.MPMS)
        End Sub

    End Class

    ''' <summary>
    ''' Thrown when reconnect attempts run out and when a call times out. The inner exception keeps
    ''' the original CommunicationException or TimeoutException.
    ''' </summary>
    Public Class WelvaNexCommException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Instance handed to the InstanceContext when each client is built. Dummy has an empty body,
    ''' so a call to it from the server has no effect.
    ''' </summary>
    Friend Class WelvaNexCallback
        Implements IRemoteWelvaNexCallback
        Public Sub Dummy() Implements IRemoteWelvaNexCallback.Dummy
        End Sub
    End Class
End Module
