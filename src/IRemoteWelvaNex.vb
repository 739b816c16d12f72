' Declares the client side of a duplex WCF service contract whose operations set and read field,
' temperature, chamber and axis position values, query setpoints and limits, wait on conditions,
' pass text commands and read SDO values. Requests and replies are matched to the service by the
' Action and ReplyAction URIs and the contract namespace, so those strings must stay identical to
' the server's. Because IRemoteWelvaNexCallback is named as the callback contract, a channel for
' this interface is opened with an InstanceContext wrapping an object that implements the
' callback.
Imports System.CodeDom.Compiler
Imports System.ServiceModel
Imports PelroZo.WelvaNex.PelroZo.WelvaNexServer


''' <summary>
''' ConfigurationName is the value an endpoint's contract attribute in the application configuration
''' must match.
''' </summary>
<ServiceContract([Namespace]:="http://PelroZo.WelvaNexServer", ConfigurationName:="IRemoteWelvaNex", CallbackContract:=GetType(IRemoteWelvaNexCallback)), _
 GeneratedCode("System.ServiceModel", "4.0.0.0")> _
Public Interface IRemoteWelvaNex
    ''' <summary>
    ''' The enum argument is serialized by member name, so an integer cast to
    ''' WelvaNexBaseWelvaNexType that names no member cannot be sent.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetMultiVuType", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetMultiVuTypeResponse")> _
    Function SetMultiVuType(ByVal IntrumentType As WelvaNexBaseWelvaNexType) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetField", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetFieldResponse")> _
    Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer
    
    ''' <summary>
    ''' ByRef parameters are WCF ref parameters: the caller's values are sent and then overwritten
    ''' with the values from the reply, alongside the Integer result.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetField", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldResponse")> _
    Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetTemperature", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetTemperatureResponse")> _
    Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperature", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperatureResponse")> _
    Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetChamber", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetChamberResponse")> _
    Function SetChamber(ByVal Code As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetChamber", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetChamberResponse")> _
    Function GetChamber(ByRef Status As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetPosition", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetPositionResponse")> _
    Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As WelvaNexBasePositionMode) As Integer
    
    ''' <summary>
    ''' Status comes back as a WelvaNexBasePositionStatus, so compare it against named members
    ''' rather than raw numbers.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPosition", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPositionResponse")> _
    Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As WelvaNexBasePositionStatus) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperatureSetpoints", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperatureSetpointsResponse")> _
    Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTempLimits", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTempLimitsResponse")> _
    Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldSetpoints", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldSetpointsResponse")> _
    Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetMagnetLimits", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetMagnetLimitsResponse")> _
    Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
    
    ''' <summary>
    ''' Unlike the other operations this returns Boolean, and since the request stays open until the
    ''' reply arrives, the client binding's send timeout caps how long the wait can last.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/WaitConditionReached", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/WaitConditionReachedResponse")> _
    Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
    
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPPMSItem", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPPMSItemResponse")> _
    Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer
    
    ''' <summary>
    ''' The timeout argument is only data passed to the service; the WCF send timeout still bounds
    ''' the whole call.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SendPpmsCommand", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SendPpmsCommandResponse")> _
    Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
    
    ''' <summary>
    ''' ReadSDO returns Object, so the serializer must know each concrete type that may come back;
    ''' the ServiceKnownType list adds the contract enums and CANFault to the primitives already
    ''' known. A CANFault raised by the service arrives as FaultException(Of CANFault), exposing its
    ''' detail. valType uses the Global path because another TCanType is declared outside this
    ''' namespace.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/ReadSDO", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/ReadSDOResponse"), _
     FaultContract(GetType(CANFault), Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/ReadSDOCANFaultFault", Name:="CANFault", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer"), _
     ServiceKnownType(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.TCanType)), _
     ServiceKnownType(GetType(WelvaNexBasePositionMode)), _
     ServiceKnownType(GetType(WelvaNexBaseWelvaNexType)), _
     ServiceKnownType(GetType(CANFault)), _
     ServiceKnownType(GetType(WelvaNexBasePositionStatus))> _
    Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.TCanType) As Object
End Interface

''' <summary>
''' The client implements this and hands it to the duplex channel through an InstanceContext.
''' </summary>
<GeneratedCode("System.ServiceModel", "4.0.0.0")> _
Public Interface IRemoteWelvaNexCallback
    ''' <summary>
    ''' Lets the service invoke a call on the client over the duplex channel; it carries no data.
    ''' </summary>
    <OperationContract([Action]:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/Dummy", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/DummyResponse")> _
    Sub Dummy()
End Interface
