Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports PelroZo.WelvaNex.PelroZo.WelvaNexServer

''' <summary>
''' The client of the duplex contract: each operation is passed to the channel as it is.
''' </summary>
Public Class RemoteWelvaNexClient
    Inherits DuplexClientBase(Of IRemoteWelvaNex)
    Implements IRemoteWelvaNex

    ''' <summary>
    ''' callbackInstance holds the object that receives the server's duplex callbacks. The base
    ''' class makes the channel only when it is first needed, through CreateChannel below.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    ' Mono's WCF connects while it makes the channel and lets a refused connection out as a
    ' SocketException, where WCF reports EndpointNotFoundException.
    Protected Overrides Function CreateChannel() As IRemoteWelvaNex
        ' The wrapper keeps the SocketException as InnerException. Callers can then catch
        ' EndpointNotFoundException on both runtimes and still reach the socket error.
        Try
            Return MyBase.CreateChannel()
        Catch ex As Net.Sockets.SocketException
            Throw New EndpointNotFoundException(ex.Message, ex)
        End Try
    End Function

    ' Under Mono the server never answers the close of a duplex session, so a close that gets no
    ' answer within a second ends the session at once; either way the factory is let go.
    Public Shadows Sub Close()
        ' Close and Abort are Shadows, not Overrides. A caller holding this object as ClientBase
        ' or ICommunicationObject gets the base versions, not these. Only a TimeoutException is
        ' swallowed here; any other exception from Close propagates and skips the Abort.
        Try
            InnerChannel.Close(TimeSpan.FromSeconds(1))
        Catch ex As TimeoutException
        End Try
        ' Called through Me, so this reaches the shadowing Abort below and not the base one.
        Abort()
    End Sub

    ' Mono's Abort first makes the channel when there is none, and so connects again; a client
    ' whose channel was never made lets only its factory go.
    Public Shadows Sub Abort()
        ' State stays Created until the first operation opens the channel. A client closed before
        ' any call therefore takes the factory branch.
        If State = CommunicationState.Created Then ChannelFactory.Abort() Else MyBase.Abort()
    End Sub

    ''' <summary>
    ''' Each operation below is one synchronous round trip on Channel. The server's return code
    ''' comes back unchanged, and ByRef arguments are filled from the reply.
    ''' </summary>
    Public Function SetMultiVuType(ByVal IntrumentType As WelvaNexBaseWelvaNexType) As Integer Implements IRemoteWelvaNex.SetMultiVuType
        Return Channel.SetMultiVuType(IntrumentType)
    End Function

    ''' <summary>
    ''' Approach and Mode travel as plain Integers in this contract, so callers pass the numbers of
    ''' their enum values.
    ''' </summary>
    Public Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteWelvaNex.SetField
        Return Channel.SetField(Field, Rate, Approach, Mode)
    End Function

    Public Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteWelvaNex.SetFieldCartesian
        Return Channel.SetFieldCartesian(fieldX, fieldY, fieldZ, Rate, Approach, Mode)
    End Function

    Public Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteWelvaNex.SetFieldSpherical
        Return Channel.SetFieldSpherical(fieldMag, theta, phi, Rate, Approach, Mode)
    End Function

    Public Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetField
        Return Channel.GetField(Field, Status)
    End Function

    Public Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetFieldCartesian
        Return Channel.GetFieldCartesian(fieldX, fieldY, fieldZ, Status)
    End Function

    Public Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetFieldSpherical
        Return Channel.GetFieldSpherical(fieldMag, theta, phi, Status)
    End Function

    Public Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer Implements IRemoteWelvaNex.SetTemperature
        Return Channel.SetTemperature(Temperature, Rate, Approach)
    End Function

    Public Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetTemperature
        Return Channel.GetTemperature(Temperature, Status)
    End Function

    Public Function SetChamber(ByVal Code As Integer) As Integer Implements IRemoteWelvaNex.SetChamber
        Return Channel.SetChamber(Code)
    End Function

    Public Function GetChamber(ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetChamber
        Return Channel.GetChamber(Status)
    End Function

    Public Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As WelvaNexBasePositionMode) As Integer Implements IRemoteWelvaNex.SetPosition
        Return Channel.SetPosition(Axis, Position, Speed, Mode)
    End Function

    Public Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As WelvaNexBasePositionStatus) As Integer Implements IRemoteWelvaNex.GetPosition
        Return Channel.GetPosition(Axis, Position, Status)
    End Function

    Public Function SetCryostat(ByVal Code As Integer) As Integer Implements IRemoteWelvaNex.SetCryostat
        Return Channel.SetCryostat(Code)
    End Function

    Public Function GetCryostat(ByRef Status As Integer) As Integer Implements IRemoteWelvaNex.GetCryostat
        Return Channel.GetCryostat(Status)
    End Function

    Public Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer Implements IRemoteWelvaNex.GetTemperatureSetpoints
        Return Channel.GetTemperatureSetpoints(Temperature, Rate, Approach)
    End Function

    Public Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer Implements IRemoteWelvaNex.GetTempLimits
        Return Channel.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)
    End Function

    Public Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer Implements IRemoteWelvaNex.GetFieldSetpoints
        Return Channel.GetFieldSetpoints(Field, Rate, Approach, Mode)
    End Function

    Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer Implements IRemoteWelvaNex.GetMagnetLimits
        Return Channel.GetMagnetLimits(MaxField, MinRate, MaxRate)
    End Function

    ''' <summary>
    ''' Unlike the other operations, this one returns the server's Boolean answer itself rather than
    ''' a status code.
    ''' </summary>
    Public Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean Implements IRemoteWelvaNex.WaitConditionReached
        Return Channel.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
    End Function

    ''' <summary>
    ''' The parameter named Channel hides the inherited Channel property. The proxy is therefore
    ''' reached through MyBase.Channel, because plain Channel here is the Integer.
    ''' </summary>
    Public Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer Implements IRemoteWelvaNex.GetPPMSItem
        Return MyBase.Channel.GetPPMSItem(Channel, Result, Fast)
    End Function

    ''' <summary>
    ''' timeout goes to the server as a value. The round trip is still bounded by the binding's own
    ''' send timeout on this side.
    ''' </summary>
    Public Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer Implements IRemoteWelvaNex.SendPpmsCommand
        Return Channel.SendPpmsCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
    End Function

    ''' <summary>
    ''' The result is typed Object, so the caller casts it according to the valType it asked for.
    ''' </summary>
    Public Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As PelroZo.WelvaNexServer.TCanType) As Object Implements IRemoteWelvaNex.ReadSDO
        Return Channel.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
    End Function
End Class
