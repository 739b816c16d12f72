' Sends one command through the native GpibSend export of ppmscomm.dll. SendPpmsCommand wraps it
' with fixed 1024-character buffers, trims the reply at its first semicolon and merges both status
' codes.
Imports System.Text
Imports System.Runtime.InteropServices

Friend Class QdGPIB
    Public Shared Function SendPpmsCommand(ByVal command As String, ByRef reply As String, ByRef err As String, ByVal timeout As Double) As Integer
        Dim res As Integer
        Dim i As Integer
        Dim BufSize As Integer = 1024
        Dim q As New System.Text.StringBuilder(BufSize + 1)
        Dim e As New System.Text.StringBuilder(BufSize + 1)
        Dim bytesRead As Integer = 0
        Dim device As Integer = 0

        Dim PpmsError As Integer = 0

        ' CUInt rounds the timeout and throws OverflowException if it is negative, and a null
        ' command fails here at command.Length.
        res = GPIB.GpibSend(device, command, command.Length, q, BufSize, bytesRead, PpmsError, e, 80, 0, CUInt(timeout))

        reply = q.ToString()
        i = reply.IndexOf(";")
        ' A reply of "12.5;OK" becomes "12.5", and a reply with no semicolon is kept whole.
        If (i <> -1) Then
            reply = reply.Remove(i)
        End If
        err = e.ToString()
        ' With a bitwise Or the result is nonzero if either code is nonzero, but the two codes
        ' cannot be told apart afterwards.
        Return res Or PpmsError
    End Function
End Class


Friend Class GPIB

    <DllImport("ppmscomm.dll", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)> _
    Public Shared Function GpibSend(ByVal device As Integer, ByVal command As String, ByVal bytesToSend As Integer, ByVal response As StringBuilder, ByVal responseSize As Integer, ByRef bytesRead As Integer, ByRef pPpmsError As Integer, ByVal errorStr As StringBuilder, ByVal errorSize As Integer, ByVal swap As Integer, ByVal mutexTimeout As UInteger) As Integer
    End Function

End Class
