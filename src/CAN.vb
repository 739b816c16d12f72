Option Explicit On
Option Strict On

Imports System.ServiceModel

#Region " CANOpen SDO Definitions "

Friend Enum TCanAttr
    RW = 0
    RO = 1
    WO = 2
    WhoCares = 3
End Enum

''' <summary>
''' Members take implicit values 0 to 12 and match the TCanType of the same names in the service
''' reference, so adding or reordering one here breaks that match.
''' </summary>
Public Enum TCanType
    unknown
    S8
    U8
    S16
    U16
    S32
    U32
    S64
    U64
    F32
    F64
    STR
    Bin
End Enum

''' <summary>
''' SDO support added Nov. 2012.  This is the structure used to look these things up
''' </summary>
Friend Structure SDO_Object
    Public nodeID As Long
    Public sdIndex As Long
    Public sdSubIndex As Long
    Public valType As TCanType
End Structure

#End Region
