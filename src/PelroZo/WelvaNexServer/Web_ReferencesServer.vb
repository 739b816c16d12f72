' Declares the client-side WCF contracts for talking to a remote instrument server: data-contract
' enums that travel as message parameters, the duplex service contract IRemoteWelvaNex, and the
' callback contract IRemoteWelvaNexCallback that the client must implement. None of the operations
' is marked one-way, so each is request-reply. A ByVal argument goes to the server only. A ByRef
' parameter is serialized in both directions, so the value in the reply overwrites the caller's
' variable. The operations reach the enums through the path
' Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer, so the namespace block below sits inside a
' PelroZo.WelvaNex root. Contract names, XML namespaces and Action strings must match the server's
' exactly, or calls and serialization fail.
Option Explicit On

Imports System.ServiceModel

Namespace PelroZo.WelvaNexServer

    ''' <summary>
    ''' The data contract serializer writes enum members by name, so MoveToPosition travels as the
    ''' text "MoveToPosition", not as 0. Renaming a member breaks the match with the server.
    ''' Changing a member's number only changes the value seen inside this process. The Name
    ''' "WelvaNexBase.PositionMode" is the contract name the server uses for this enum.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>
    <System.Runtime.Serialization.DataContractAttribute(Name:="WelvaNexBase.PositionMode", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")>
    Public Enum WelvaNexBasePositionMode As Integer
        <System.Runtime.Serialization.EnumMemberAttribute()>
        MoveToPosition = 0
        <System.Runtime.Serialization.EnumMemberAttribute()>
        MoveToLimitAndDefinePosition = 1
        <System.Runtime.Serialization.EnumMemberAttribute()>
        DefinePosition = 2
    End Enum

    ''' <summary>
    ''' Every integer from 0 to 15 has a member here, so any status in that range can be serialized
    ''' by name. A value with no member, such as 16, has no name to send, and the serializer throws
    ''' instead of passing the number through.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>
    <System.Runtime.Serialization.DataContractAttribute(Name:="WelvaNexBase.PositionStatus", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")>
    Public Enum WelvaNexBasePositionStatus As Integer
        <System.Runtime.Serialization.EnumMemberAttribute()>
        PositionUnknown = 0
        <System.Runtime.Serialization.EnumMemberAttribute()>
        AtTarget = 1
        ''' <summary>
        ''' The UnusedN placeholders fill the gaps between the named states. Removing one makes that
        ''' numeric status unserializable. For example, a status of 3 with Unused3 removed would
        ''' fail when the message is built.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused2 = 2
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused3 = 3
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused4 = 4
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Moving = 5
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused6 = 6
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused7 = 7
        <System.Runtime.Serialization.EnumMemberAttribute()>
        AtLimitSwitch = 8
        <System.Runtime.Serialization.EnumMemberAttribute()>
        AtIndexSwitch = 9
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused10 = 10
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused11 = 11
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused12 = 12
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused13 = 13
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Unused14 = 14
        <System.Runtime.Serialization.EnumMemberAttribute()>
        PositionFailure = 15
    End Enum

    ''' <summary>
    ''' Members 0 to 4 are consecutive, while MPMS has a number far outside that run. Because
    ''' members cross the wire by name, that number matters only to code that casts integers to this
    ''' enum.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>
    <System.Runtime.Serialization.DataContractAttribute(Name:="WelvaNexBase.WelvaNexType", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")>
    Public Enum WelvaNexBaseWelvaNexType As Integer
        <System.Runtime.Serialization.EnumMemberAttribute()>
        PPMS = 0
        <System.Runtime.Serialization.EnumMemberAttribute()>
        VersaLab = 1
        <System.Runtime.Serialization.EnumMemberAttribute()>
        DynaCool = 2
        <System.Runtime.Serialization.EnumMemberAttribute()>
        SVSM = 3
        <System.Runtime.Serialization.EnumMemberAttribute()>
        OptiCool = 4
        <System.Runtime.Serialization.EnumMemberAttribute()>
        MPMS = 4121982
    End Enum

    ''' <summary>
    ''' Explicit values 0 to 12 line up name for name with the implicitly numbered TCanType in
    ''' CAN.vb. The two enums must stay in step.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>
    <System.Runtime.Serialization.DataContractAttribute(Name:="TCanType", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")>
    Public Enum TCanType As Integer
        ''' <summary>
        ''' unknown = 0 is also the default value of a field of this type that was never assigned.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>
        unknown = 0
        <System.Runtime.Serialization.EnumMemberAttribute()>
        S8 = 1
        <System.Runtime.Serialization.EnumMemberAttribute()>
        U8 = 2
        <System.Runtime.Serialization.EnumMemberAttribute()>
        S16 = 3
        <System.Runtime.Serialization.EnumMemberAttribute()>
        U16 = 4
        <System.Runtime.Serialization.EnumMemberAttribute()>
        S32 = 5
        <System.Runtime.Serialization.EnumMemberAttribute()>
        U32 = 6
        <System.Runtime.Serialization.EnumMemberAttribute()>
        S64 = 7
        <System.Runtime.Serialization.EnumMemberAttribute()>
        U64 = 8
        ''' <summary>
        ''' Worked example: CAN.vb's TCanType.F32 converts to the Integer 9, and casting 9 to this
        ''' enum gives F32 again. On the wire it is sent as the name "F32". If the two enums drift
        ''' apart, an integer cast silently picks the wrong member.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>
        F32 = 9
        <System.Runtime.Serialization.EnumMemberAttribute()>
        F64 = 10
        <System.Runtime.Serialization.EnumMemberAttribute()>
        STR = 11
        <System.Runtime.Serialization.EnumMemberAttribute()>
        Bin = 12
    End Enum

    ''' <summary>
    ''' The detail of the fault ReadSDO declares; the fault's reason carries the CAN error text.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="CANFault", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")>
    Public Class CANFault
    End Class

End Namespace

''' <summary>
''' CallbackContract makes this a duplex contract. The client must open it over a duplex-capable
''' binding with an instance context that implements IRemoteWelvaNexCallback. ConfigurationName
''' "IRemoteWelvaNex" is the name that endpoint configuration must use to refer to this contract.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
<System.ServiceModel.ServiceContractAttribute([Namespace]:="http://PelroZo.WelvaNexServer", ConfigurationName:="IRemoteWelvaNex", CallbackContract:=GetType(IRemoteWelvaNexCallback))>
Public Interface IRemoteWelvaNex

    ''' <summary>
    ''' Takes the instrument kind as a WelvaNexBaseWelvaNexType, so only its declared members can be
    ''' sent. The Integer result is returned unchanged from the server.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetMultiVuType", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetMultiVuTypeResponse")>
    Function SetMultiVuType(ByVal IntrumentType As Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.WelvaNexBaseWelvaNexType) As Integer

    ''' <summary>
    ''' Rate, Approach and Mode are plain Integers and Doubles, not enums, so their allowed values
    ''' are fixed only by the server. The field is given as one magnitude, unlike the Cartesian and
    ''' Spherical variants below.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetField", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetFieldResponse")>
    Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Same Rate, Approach and Mode parameters as SetField, but the target is split into three
    ''' components.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetFieldCartesian", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetFieldCartesianResponse")>
    Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' The target is given as a magnitude plus the angles theta and phi. The angle units are
    ''' whatever the server expects, since nothing here converts them.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetFieldSpherical", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetFieldSphericalResponse")>
    Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Field and Status are ByRef, so the caller's starting values are sent as well, and both are
    ''' replaced by the server's reply. Only the Integer result is the call's own return value.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetField", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldResponse")>
    Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer

    ''' <summary>
    ''' Returns the three field components and one shared Status through ByRef parameters.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldCartesian", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldCartesianResponse")>
    Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As Integer) As Integer

    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldSpherical", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldSphericalResponse")>
    Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As Integer) As Integer

    ''' <summary>
    ''' Unlike the field setters, this takes no Mode argument, only Temperature, Rate and Approach.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetTemperature", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetTemperatureResponse")>
    Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer

    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperature", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperatureResponse")>
    Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer

    ''' <summary>
    ''' The chamber is selected by a bare Integer Code, with no enum to limit its values.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetChamber", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetChamberResponse")>
    Function SetChamber(ByVal Code As Integer) As Integer

    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetChamber", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetChamberResponse")>
    Function GetChamber(ByRef Status As Integer) As Integer

    ''' <summary>
    ''' Axis is a free string, so an axis name the server does not recognise is caught only by the
    ''' server. Mode is sent by member name.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetPosition", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetPositionResponse")>
    Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.WelvaNexBasePositionMode) As Integer

    ''' <summary>
    ''' The server's Status reply must be one of WelvaNexBasePositionStatus's members. Any other
    ''' number makes deserialization of the reply fail before the caller sees Position.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPosition", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPositionResponse")>
    Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.WelvaNexBasePositionStatus) As Integer

    ''' <summary>
    ''' Like SetChamber, the cryostat is driven by a bare Integer Code.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetCryostat", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SetCryostatResponse")>
    Function SetCryostat(ByVal Code As Integer) As Integer

    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetCryostat", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetCryostatResponse")>
    Function GetCryostat(ByRef Status As Integer) As Integer

    ''' <summary>
    ''' Reads back the last temperature target through three ByRef parameters rather than the
    ''' measured value that GetTemperature returns.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperatureSetpoints", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTemperatureSetpointsResponse")>
    Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer

    ''' <summary>
    ''' Returns four limits at once. The caller should pass variables it is ready to have
    ''' overwritten.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTempLimits", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetTempLimitsResponse")>
    Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer

    ''' <summary>
    ''' Mirrors SetField's parameters as ByRef outputs, so a caller can read the setpoint back and
    ''' resend it.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldSetpoints", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetFieldSetpointsResponse")>
    Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer

    ''' <summary>
    ''' Unlike GetTempLimits, this has no minimum field, only MaxField and two rate limits.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetMagnetLimits", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetMagnetLimitsResponse")>
    Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer

    ''' <summary>
    ''' The only operation here that returns Boolean instead of Integer. The four flags are sent as
    ''' given, and any mix of them is allowed by the contract.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/WaitConditionReached", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/WaitConditionReachedResponse")>
    Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean

    ''' <summary>
    ''' Channel and Fast go to the server only. Result is ByRef, so a String reply comes back in it.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPPMSItem", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/GetPPMSItemResponse")>
    Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer

    ''' <summary>
    ''' PpmsReply and ErrorReply are both ByRef Strings filled from the reply. Device and timeout
    ''' are inputs only. timeout is a Double whose unit is set by the server.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SendPpmsCommand", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/SendPpmsCommandResponse")>
    Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer

#Region " SVSM compatible CANOpen functions"

    ''' <summary>
    ''' Performs a CANOpen read of the specified object for the specified device.
    ''' </summary>
    ''' <param name="nodeID">Node ID of device (top digit)</param>
    ''' <param name="sdIndex">Object index (first two digits after node)</param>
    ''' <param name="sdSubIndex">Object subindex (last two digits after node)</param>
    ''' <param name="valType">Expected value type (S8, U8, S16, U16, S32, U32, S64, U64, F32, or F64)</param>
    ''' <returns>Result object</returns>
    ''' <remarks></remarks>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/ReadSDO", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/ReadSDOResponse")>
    <System.ServiceModel.FaultContractAttribute(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.CANFault), Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/ReadSDOCANFaultFault", Name:="CANFault", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")>
    <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.WelvaNexBaseWelvaNexType))>
    <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.WelvaNexBasePositionMode))>
    <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.WelvaNexBasePositionStatus))>
    <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.TCanType))>
    <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.CANFault))>
    Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As Global.PelroZo.WelvaNex.PelroZo.WelvaNexServer.TCanType) As Object

#End Region 'SVSM compatible CANOpen functions

End Interface

''' <summary>
''' The callback has to be implemented by the client even though its only operation is Dummy.
''' Without it, the duplex contract above cannot be opened.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
Public Interface IRemoteWelvaNexCallback

    ''' <summary>
    ''' The Action strings sit under the IRemoteWelvaNex path because callback operations share the
    ''' service contract's name. The ReplyAction means the server waits for the client's
    ''' implementation to return.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/Dummy", ReplyAction:="http://PelroZo.WelvaNexServer/IRemoteWelvaNex/DummyResponse")>
    Sub Dummy()

End Interface
