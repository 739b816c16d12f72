' Provides client-side proxies that forward instrument commands to a remote server over a duplex
' WCF net.tcp channel. The abstract RemoteWelvaNex base opens the channel in its constructor and
' registers the instrument type with the server. It wraps each remote call so that a communication
' failure triggers a reconnect and one repeat of the call, while a timeout becomes a
' WelvaNexCommException. The concrete subclasses only fix the instrument type, and three of them
' also turn persistent field mode into driven mode. Connection events are appended to a
' size-capped log file on disk.
Imports PelroZo.WelvaNex.PelroZo.WelvaNexServer
Imports System.ServiceModel
Imports System.IO

Module RemoteWelvaNexClasses


    Friend MustInherit Class RemoteWelvaNex
        Inherits WelvaNexBase

        ''' <summary>
        ''' Proxy for the current connection. ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure
        ''' replaces it on every reconnect, so subclasses must read it fresh rather than keep a
        ''' copy.
        ''' </summary>
        Protected Client As RemoteWelvaNexClient
        ''' <summary>
        ''' Connection parameters are kept so that each reconnect rebuilds the same endpoint and
        ''' re-registers the same instrument type.
        ''' </summary>
        Private _ipAddress As String
        Private _portNum As UShort
        Private _InstrumentType As WelvaNexType

        ''' <summary>
        ''' Default attempt count for reconnects started by the command wrappers. With RETRY_DELAY
        ''' of 1000 ms, an unreachable server blocks the caller for at least about 60 seconds before
        ''' the exception.
        ''' </summary>
        Const NUM_RETRIES As Short = 60
        Const RETRY_DELAY As Integer = 1000

        Public Const EVENT_LOG_DIRECTORY As String = "C:\QDLogs\WelvaNex\"
        Public Const EVENT_LOG_FILENAME As String = "Event.log"
        Public Const EVENT_LOG_BACKUPFILENAME As String = "Event.bak"
        ''' <summary>
        ''' Size in bytes above which the log is moved to the backup name before the next write.
        ''' </summary>
        Public Const EVENT_LOG_MAX_LENGTH As Long = 5000000

        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort, ByVal InstrumentType As WelvaNexType)
            _ipAddress = ipAddress
            _portNum = portNum
            _InstrumentType = InstrumentType

            ' The constructor allows only 3 attempts and does not log a first error. An
            ' unreachable server therefore makes construction throw WelvaNexCommException after
            ' about three seconds of delays, and the returned error code is discarded.
            ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetMultiVuType failed", False, 3)
        End Sub
        Private Function GetEndpointAddress() As EndpointAddress
            Return New EndpointAddress("net.tcp://" & _ipAddress & ":" & _portNum & "/WelvaNexServer/Service/WelvaNexService")
        End Function
        ''' <summary>
        ''' Reconnects and re-registers the instrument type, then returns the server's error code
        ''' from SetMultiVuType. Once attempts run out it throws WelvaNexCommException with the
        ''' last CommunicationException as inner. When it returns, Client holds the new connection.
        ''' </summary>
        Private Function ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure(ByVal exMessage As String, ByVal LogFirstError As Boolean, Optional ByVal numberOfRetries As Short = NUM_RETRIES) As Integer
            ' The old proxy is closed first, and any failure while closing it, such as on a
            ' faulted channel, is swallowed so the reconnect still goes ahead.
            If Client IsNot Nothing Then
                Try
                    Client.Close()
                Catch ex As Exception
                End Try

            End If

            If LogFirstError Then WriteErrorMessageToLog(exMessage & ". Attempting to reconnect.")
            Dim i As Short
            i = 0
            ' The loop ends only by Return on success or by Throw after the last attempt. With
            ' numberOfRetries 3, three failures log "1 of 3", "2 of 3" and "3 of 3", then throw
            ' "... after 3 retries."
            While True
                Try
                    ' Each attempt builds a new duplex proxy with its own callback instance and a
                    ' TCP binding with security turned off, because a faulted channel cannot be
                    ' reused.
                    Client = New RemoteWelvaNexClient(New InstanceContext(New WelvaNexCallback()), New NetTcpBinding(SecurityMode.None), GetEndpointAddress())
                    ' SetMultiVuType is the first call on the new channel, so its success is what
                    ' confirms the connection, and its return code goes straight back to the
                    ' caller.
                    Dim errCode As Integer = Client.SetMultiVuType(CType(_InstrumentType, WelvaNexServer.WelvaNexBaseWelvaNexType))
                    WriteErrorMessageToLog("Connection to remote instrument server and MultiVu succeeded.")
                    Return errCode
                Catch ex As CommunicationException
                    ' Abort is used instead of Close because the channel has faulted.
                    Client.Abort()
                    WriteErrorMessageToLog("Connection attempt " & (i + 1) & " of " & numberOfRetries & " failed.")
                    ' The delay comes before the limit check, so the final failed attempt still
                    ' waits RETRY_DELAY before the throw.
                    Threading.Thread.Sleep(RETRY_DELAY)
                    i += 1
                    If i >= numberOfRetries Then
                        WriteErrorMessageToLog("Failed to connect to remote instrument server or server failed to connect to MultiVu.")
                        Throw New WelvaNexCommException(MakeExceptionMessage(exMessage, numberOfRetries), ex)
                    End If
                End Try
            End While
        End Function
        Public Overrides Sub Release()
            ' Client is always set here, because the constructor either connects successfully or
            ' throws.
            Client.Close()
        End Sub
        Private Function MakeExceptionMessage(ByVal messageStart As String, ByVal numberOfRetries As Short) As String
            Return messageStart & " after " & numberOfRetries & " retries."
        End Function
        ''' <summary>
        ''' Writes one timestamped line to the event log, rotating the file first when it is too
        ''' large. Every IO error is swallowed, so logging never throws into the connection
        ''' handling.
        ''' </summary>
        Private Sub WriteErrorMessageToLog(ByVal msg As String)
            Dim sw As StreamWriter = Nothing
            Dim dNow As DateTime

            dNow = DateTime.Now
            Dim filename As String = EVENT_LOG_DIRECTORY & EVENT_LOG_FILENAME
            Dim backupFilename As String = EVENT_LOG_DIRECTORY & EVENT_LOG_BACKUPFILENAME

            ' When the log exceeds EVENT_LOG_MAX_LENGTH it is moved over any existing backup, so
            ' at most one older file is kept. A failed rotation is ignored, and writing continues
            ' on the oversized file.
            Try
                ' Does the file exist?
                If System.IO.File.Exists(filename) Then
                    Dim fInfo As New FileInfo(filename)

                    ' Is the file too long?
                    If fInfo.Length > EVENT_LOG_MAX_LENGTH Then
                        ' Rename the file
                        My.Computer.FileSystem.MoveFile(filename, backupFilename, True)
                    End If
                End If

            Catch ex As Exception

            End Try

            Try
                ' Open the file
                If Not Directory.Exists(EVENT_LOG_DIRECTORY) Then
                    Directory.CreateDirectory(EVENT_LOG_DIRECTORY)
                End If

                ' The file is reopened in append mode on every message and closed straight after,
                ' so no handle stays open between writes. If WriteLine throws, sw is closed in
                ' the Catch.
                sw = New StreamWriter(filename, True)
                ' The "d" and "T" formats follow the current culture, so the timestamp layout
                ' depends on the machine's regional settings.
                sw.WriteLine(dNow.ToString("d") & " " & dNow.ToString("T") & ": " & msg)
                sw.Close()

            Catch ex As Exception
                Try
                    sw?.Close()
                Catch
                End Try
            End Try
        End Sub
        ''' <summary>
        ''' Every remote command below follows this same pattern: call; on CommunicationException
        ''' reconnect (logging the failure) and call once more; on timeout wrap in
        ''' WelvaNexCommException. Approach and Mode travel as their integer values.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Try
                Return Client.SetField(Field, Rate, CInt(Approach), CInt(Mode))

            Catch ex As CommunicationException
                ' The reconnect uses the default 60 attempts and logs the triggering failure
                ' first. Its SetMultiVuType error code is ignored.
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetField failed", True)

                ' The repeated call sits outside the Try, so a second failure surfaces as the raw
                ' CommunicationException or TimeoutException rather than a WelvaNexCommException.
                Return Client.SetField(Field, Rate, CInt(Approach), CInt(Mode))

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("SetField timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
            Try
                ' Field and Status are ByRef, so the proxy's output values reach the caller. If
                ' the first call fails, they are filled only by the repeated call.
                Return Client.GetField(Field, Status)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetField failed", True)

                Return Client.GetField(Field, Status)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetField timed out.", ex)

            End Try
        End Function
        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
            Try
                Return Client.SetTemperature(Temperature, Rate, CInt(Approach))

            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetTemperature failed", True)

                Return Client.SetTemperature(Temperature, Rate, CInt(Approach))

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("SetTemperature timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
            Try
                Return Client.GetTemperature(Temperature, Status)

            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetTemperature failed", True)

                Return Client.GetTemperature(Temperature, Status)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetTemperature timed out.", ex)

            End Try
        End Function
        Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
            Try
                Return Client.SetChamber(Code)

            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetChamber failed", True)

                Return Client.SetChamber(Code)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("SetChamber timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
            Try
                Return Client.GetChamber(Status)

            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetChamber failed", True)

                Return Client.GetChamber(Status)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetChamber timed out.", ex)

            End Try
        End Function
        Public Overrides Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
            Try
                ' Unlike SetField, Mode is passed as the enum itself, without CInt.
                Return Client.SetPosition(Axis, Position, Speed, Mode)

            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SetPosition failed", True)

                Return Client.SetPosition(Axis, Position, Speed, Mode)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("SetPosition timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
            Try
                Return Client.GetPosition(Axis, Position, Status)

            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetPosition failed", True)

                Return Client.GetPosition(Axis, Position, Status)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetPosition timed out.", ex)

            End Try
        End Function
        ''' <summary>
        ''' Approach comes back as a plain Integer, and the caller maps it to an enum if needed.
        ''' </summary>
        Public Overrides Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
            Try
                Return Client.GetTemperatureSetpoints(Temperature, Rate, Approach)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetTemperatureSetpoints failed", True)

                Return Client.GetTemperatureSetpoints(Temperature, Rate, Approach)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetTemperatureSetpoints timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
            Try
                Return Client.GetFieldSetpoints(Field, Rate, Approach, Mode)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetFieldSetpoints failed", True)

                Return Client.GetFieldSetpoints(Field, Rate, Approach, Mode)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetFieldSetpoints timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Try
                Return Client.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetTempLimits failed", True)

                Return Client.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetTempLimits timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Try
                Return Client.GetMagnetLimits(MaxField, MinRate, MaxRate)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetMagnetLimits failed", True)

                Return Client.GetMagnetLimits(MaxField, MinRate, MaxRate)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetMagnetLimits timed out.", ex)

            End Try
        End Function
        Public Overrides Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
            Try
                Return Client.GetPPMSItem(Channel, Result, Fast)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("GetPPMSItem failed", True)

                Return Client.GetPPMSItem(Channel, Result, Fast)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("GetPPMSItem timed out.", ex)

            End Try
        End Function
        Public Overrides Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
            Try
                ' The timeout argument is forwarded to the server as data, while the
                ' TimeoutException caught below comes from the channel call itself.
                Return Client.SendPpmsCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("SendPPMSCommand failed", True)

                Return Client.SendPpmsCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("SendPPMSCommand timed out.", ex)

            End Try
        End Function
        Public Overrides Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
            Try
                ' Returns the server's Boolean result rather than an error code.
                Return Client.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("WaitConditionReached failed", True)

                Return Client.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("WaitConditionReached timed out.", ex)

            End Try
        End Function
        Public Overrides Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object
            Try
                Return Client.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
            Catch e As FaultException(Of CANFault)
                Throw New CANException(e.Message)
            Catch ex As CommunicationException
                ConnectAndSetMultiVuTypeAndThrowExceptionOnFailure("ReadSDO failed", True)

                Return Client.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)

            Catch ex As TimeoutException
                Throw New WelvaNexCommException("ReadSDO timed out.", ex)

            End Try
        End Function
        Public Overrides Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Object, ByVal valType As TCanType)
            ' Always throws, because remote mode supports reading SDOs but not writing them.
            Throw New NotImplementedException("Write SDO funcionality is not available in remote mode.")
        End Sub
    End Class
    ''' <summary>
    ''' Each subclass only fixes the instrument type passed to the base constructor, which registers
    ''' it with the server on every connect.
    ''' </summary>
    Friend Class RemotePPMS
        Inherits RemoteWelvaNex
        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort)
            MyBase.New(ipAddress, portNum, WelvaNexType.PPMS)
        End Sub
    End Class

    Friend Class RemoteVersaLab
        Inherits RemoteWelvaNex
        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort)
            MyBase.New(ipAddress, portNum, WelvaNexType.VersaLab)
        End Sub
        '!! special handling for VersaLab persistent mode, even at remote connection!
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            ' Persistent mode is replaced by Driven before the call is forwarded, and all other
            ' modes pass through unchanged.
            If Mode = FieldMode.Persistent Then Mode = FieldMode.Driven
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
    End Class
    Friend Class RemoteDynaCool
        Inherits RemoteWelvaNex
        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort)
            MyBase.New(ipAddress, portNum, WelvaNexType.DynaCool)
        End Sub
        '!! special handling for DynaCool persistent mode, even at remote connection!
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            ' Same rewrite as the other persistent-mode overrides: Persistent becomes Driven, and
            ' everything else is forwarded as given.
            If Mode = FieldMode.Persistent Then Mode = FieldMode.Driven
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
    End Class
    Friend Class RemoteOptiCool
        Inherits RemoteWelvaNex
        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort)
            MyBase.New(ipAddress, portNum, WelvaNexType.OptiCool)
        End Sub
        '!! special handling for OptiCool persistent mode, even at remote connection!
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            ' Persistent becomes Driven before the call is forwarded through the base retry
            ' wrapper.
            If Mode = FieldMode.Persistent Then Mode = FieldMode.Driven
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function
    End Class
    Friend Class RemoteSVSM
        Inherits RemoteWelvaNex
        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort)
            MyBase.New(ipAddress, portNum, WelvaNexType.SVSM)
        End Sub
    End Class
    Friend Class RemoteMPMS
        Inherits RemoteWelvaNex
        Public Sub New(ByVal ipAddress As String, ByVal portNum As UShort)
            MyBase.New(ipAddress, portNum, WelvaNexType.MPMS)
        End Sub
    End Class
    ''' <summary>
    ''' Thrown when reconnect attempts run out or a call times out. Inner holds the
    ''' CommunicationException or TimeoutException that caused it.
    ''' </summary>
    Public Class WelvaNexCommException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
    ''' <summary>
    ''' The proxy is duplex, since it is built with an InstanceContext, so a callback implementation
    ''' is required. Dummy does nothing.
    ''' </summary>
    Friend Class WelvaNexCallback
        Implements IRemoteWelvaNexCallback
        Public Sub Dummy() Implements IRemoteWelvaNexCallback.Dummy

        End Sub
    End Class
End Module
