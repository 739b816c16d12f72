' Declares the data-contract enums the remote contract uses for positioning mode, positioner
' status and instrument type. Each is serialized by member name under the contract name given in
' DataContract, so renaming a member or contract changes what the server receives, while the
' implicit numeric values matter only to local code.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization


Namespace PelroZo.WelvaNexServer
    ''' <summary>
    ''' The wire name WelvaNexBase.PositionMode differs from the .NET name; only the contract name
    ''' and namespace must match the server.
    ''' </summary>
    <GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     DataContract(Name:="WelvaNexBase.PositionMode", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")> _
    Public Enum WelvaNexBasePositionMode


        <EnumMember()> _
        MoveToPosition

        <EnumMember()> _
        MoveToLimitAndDefinePosition

        <EnumMember()> _
        DefinePosition
    End Enum

    '''<summary>
    '''Contains as enumerated list of Positioner Status
    '''</summary>
    <GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     DataContract(Name:="WelvaNexBase.PositionStatus", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")> _
    Public Enum WelvaNexBasePositionStatus


        <EnumMember()> _
        PositionUnknown

        <EnumMember()> _
        AtTarget

        ''' <summary>
        ''' The Unused members fix each later implicit value: AtTarget is 1, Moving 5, AtLimitSwitch
        ''' 8, AtIndexSwitch 9 and PositionFailure 15; removing one would shift every value after
        ''' it.
        ''' </summary>
        <EnumMember()> _
        Unused2

        <EnumMember()> _
        Unused3

        <EnumMember()> _
        Unused4

        <EnumMember()> _
        Moving

        <EnumMember()> _
        Unused6

        <EnumMember()> _
        Unused7

        <EnumMember()> _
        AtLimitSwitch

        <EnumMember()> _
        AtIndexSwitch

        <EnumMember()> _
        Unused10

        <EnumMember()> _
        Unused11

        <EnumMember()> _
        Unused12

        <EnumMember()> _
        Unused13

        <EnumMember()> _
        Unused14

        <EnumMember()> _
        PositionFailure
    End Enum

    <GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     DataContract(Name:="WelvaNexBase.WelvaNexType", [Namespace]:="http://schemas.datacontract.org/2004/07/PelroZo.WelvaNexServer")> _
    Public Enum WelvaNexBaseWelvaNexType


        ''' <summary>
        ''' Being first, PPMS is the value 0 an unset WelvaNexBaseWelvaNexType holds.
        ''' </summary>
        <EnumMember()> _
        PPMS

        <EnumMember()> _
        VersaLab

        <EnumMember()> _
        DynaCool

        <EnumMember()> _
        SVSM

        <EnumMember()> _
        OptiCool
    End Enum
End Namespace
