' Defines the data-contract form of the CAN value-type codes passed as valType to ReadSDO,
' serialized by member name in the server's namespace.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization


Namespace PelroZo.WelvaNexServer
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="TCanType", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")> _
Public Enum TCanType


    ''' <summary>
    ''' Being first, unknown is the value 0 an unset TCanType holds.
    ''' </summary>
    <EnumMember()> _
    unknown

    <EnumMember()> _
    S8

    <EnumMember()> _
    U8

    <EnumMember()> _
    S16

    <EnumMember()> _
    U16

    <EnumMember()> _
    S32

    <EnumMember()> _
    U32

    <EnumMember()> _
    S64

    <EnumMember()> _
    U64

    <EnumMember()> _
    F32

    <EnumMember()> _
    F64

    <EnumMember()> _
    STR

    <EnumMember()> _
    Bin


End Enum
End Namespace
