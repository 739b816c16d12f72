Imports System.Runtime.InteropServices

''' <summary>
''' Thrown when a CANopen SDO transfer fails; the message gives the device's error code.
''' </summary>
Public Class CANException : Inherits Exception
    ''' <summary>
    ''' QdCan's Transfer builds this message from the operation name, node, object index and
    ''' sub-index, the attempt count and the last error code.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' The one CAN bus connection shared by all callers. Each SDO transfer is tried up to
''' numberOfAttempts times; values travel as the little-endian bytes of their TCanType.
''' </summary>
Friend Class QdCan
    ''' <summary>
    ''' Set on the first call to Instance and kept for the rest of the process; nothing in this
    ''' class ever clears it.
    ''' </summary>
    Private Shared ThisInstance As QdCan
    ''' <summary>
    ''' ReadSDO passes this size to the native call, so a read never hands the device more than 1024
    ''' bytes of buffer.
    ''' </summary>
    Private Const MAX_SDO_SIZE As Integer = 1024
    ''' <summary>
    ''' This field is public and belongs to the shared instance, so a change made through Instance
    ''' applies to every later transfer. A value below 1 skips the retry loop, and Transfer then
    ''' throws at once with error code -1.
    ''' </summary>
    Public numberOfAttempts As Integer = 3

    Public Shared Function Instance() As QdCan
        If ThisInstance Is Nothing Then ThisInstance = New QdCan
        Return ThisInstance
    End Function

    ''' <summary>
    ''' Decodes the reply by valType. The fixed-size types read from offset 0 whatever bytesRead
    ''' says. STR and any type outside the numeric cases use exactly bytesRead bytes. The result
    ''' comes back as a boxed number, a String or the raw Byte array.
    ''' </summary>
    Public Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object
        ' The buffer starts zeroed, so an object shorter than its type reads as zero-extended.
        Dim buffer(MAX_SDO_SIZE - 1) As Byte
        Dim bytesRead As Integer
        ' Transfer throws when no attempt answers 0, so decoding runs only after a success. The
        ' lambda captures buffer and bytesRead, so the data decoded is the one the successful
        ' attempt left there.
        Transfer(Function() CANCOMM.QD_ReadSDO(nodeID, sdIndex, sdSubIndex, buffer, buffer.Length, bytesRead), "ReadSDO", nodeID, sdIndex, sdSubIndex)
        Select Case valType
            ' The sign is applied by hand: a byte of 200 gives 200 - 256 = -56, and a byte of 100
            ' stays 100.
            Case TCanType.S8 : Return CSByte(buffer(0) - If(buffer(0) > 127, 256, 0))
            Case TCanType.U8 : Return buffer(0)
            ' BitConverter follows the host's byte order, so these decodings match the
            ' little-endian wire format only on a little-endian host. For example, the bytes 34 12
            ' read as S16 give &H1234, which is 4660.
            Case TCanType.S16 : Return BitConverter.ToInt16(buffer, 0)
            Case TCanType.U16 : Return BitConverter.ToUInt16(buffer, 0)
            Case TCanType.S32 : Return BitConverter.ToInt32(buffer, 0)
            Case TCanType.U32 : Return BitConverter.ToUInt32(buffer, 0)
            Case TCanType.S64 : Return BitConverter.ToInt64(buffer, 0)
            Case TCanType.U64 : Return BitConverter.ToUInt64(buffer, 0)
            Case TCanType.F32 : Return BitConverter.ToSingle(buffer, 0)
            Case TCanType.F64 : Return BitConverter.ToDouble(buffer, 0)
        End Select
        ' Reached only for STR and for types without a numeric case. Trimming to bytesRead means
        ' an empty reply gives an empty string or an empty array.
        Array.Resize(buffer, bytesRead)
        If valType = TCanType.STR Then Return Text.Encoding.UTF8.GetString(buffer)
        Return buffer
    End Function

    ''' <summary>
    ''' The Object is converted with VB's own conversions. A value outside the chosen type's range,
    ''' such as 300 for U8, throws OverflowException before any transfer begins.
    ''' </summary>
    Public Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Object, ByVal valType As TCanType)
        Dim data As Byte()
        Select Case valType
            ' Masking gives the two's-complement byte, so -56 is sent as 200 (&HC8).
            Case TCanType.S8 : data = New Byte() {CByte(CSByte(writeValue) And &HFF)}
            Case TCanType.U8 : data = New Byte() {CByte(writeValue)}
            Case TCanType.S16 : data = BitConverter.GetBytes(CShort(writeValue))
            Case TCanType.U16 : data = BitConverter.GetBytes(CUShort(writeValue))
            Case TCanType.S32 : data = BitConverter.GetBytes(CInt(writeValue))
            Case TCanType.U32 : data = BitConverter.GetBytes(CUInt(writeValue))
            Case TCanType.S64 : data = BitConverter.GetBytes(CLng(writeValue))
            Case TCanType.U64 : data = BitConverter.GetBytes(CULng(writeValue))
            Case TCanType.F32 : data = BitConverter.GetBytes(CSng(writeValue))
            Case TCanType.F64 : data = BitConverter.GetBytes(CDbl(writeValue))
            Case TCanType.STR : data = Text.Encoding.UTF8.GetBytes(CStr(writeValue))
            ' Any other type must already be a Byte array. Another object type throws
            ' InvalidCastException here, and Nothing fails later on data.Length.
            Case Else : data = DirectCast(writeValue, Byte())
        End Select
        ' Exactly data.Length bytes are sent, for example 4 for S32 and 8 for F64.
        Transfer(Function() CANCOMM.QD_WriteSDO(nodeID, sdIndex, sdSubIndex, data, data.Length), "WriteSDO", nodeID, sdIndex, sdSubIndex)
    End Sub

    ' Runs one transfer until the device answers 0, at most numberOfAttempts times.
    Private Sub Transfer(ByVal attempt As Func(Of Integer), ByVal what As String, ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer)
        ' Starts at -1 so the exception message still carries a code when the loop never runs.
        Dim errorCode As Integer = -1
        ' Attempts follow one another with no delay. An exception thrown by the native call is not
        ' caught, so it ends the loop at once.
        For i = 1 To numberOfAttempts
            errorCode = attempt()
            If errorCode = 0 Then Return
        Next
        ' Only the last attempt's code is reported. The index is shown in hex and the sub-index in
        ' decimal, so node 5, index &H6040, sub-index 2 reads "object 6040.2".
        Throw New CANException(what & " of node " & nodeID & " object " & Hex(sdIndex) & "." & sdSubIndex & " failed after " &
                               numberOfAttempts & " attempts, error code " & errorCode & ".")
    End Sub
End Class

''' <summary>
''' The native CAN library: its clock and the SDO transfers. Each transfer returns 0 or the
''' device's error code.
''' </summary>
Friend Class CANCOMM
    ''' <summary>
    ''' Cdecl has to match how the native library exports these functions, otherwise the stack is
    ''' unbalanced after each call.
    ''' </summary>
    <DllImport("qdcancomm", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function QD_TimeStamp() As Double
    End Function

    ''' <summary>
    ''' The buffer is marshaled In and Out, so what the native code writes is copied back into the
    ''' managed array. bytesRead comes back by reference.
    ''' </summary>
    <DllImport("qdcancomm", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function QD_ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, <[In], Out> ByVal buffer As Byte(), ByVal bufferSize As Integer, ByRef bytesRead As Integer) As Integer
    End Function

    ''' <summary>
    ''' The data goes in only, and QdCan always passes data.Length as the length.
    ''' </summary>
    <DllImport("qdcancomm", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function QD_WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal data As Byte(), ByVal length As Integer) As Integer
    End Function
End Class
