Option Strict Off
Option Explicit On
Imports System


''' <summary>
''' Owns the native module handle. Derived constructors load the library and bind function delegates
''' from it.
''' </summary>
Public MustInherit Class QDStateMachineBase
    Implements IDisposable
    Protected pDll As IntPtr
    Protected disposed As Boolean = False


    ''' <summary>
    ''' Members number from 0 in declaration order, so reordering or inserting changes the values of
    ''' all later members.
    ''' </summary>
    Protected Enum vi_error
        SUCCESS
        FAIL
        INVALID_PARAMETER
        STATE_ENGINE_NOT_RUNNING
        UNABLE_TO_START
        UNHANDLED_EXCEPTION
        NOT_READY
        INPUT_PAR_OUT_OF_RANGE
        COMM_LAYER_ERROR
        NUM_ERRORS
    End Enum

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            ' Runs only once because of the disposed flag. After this, every delegate bound from
            ' pDll must not be called.
            Call FreeLibrary(pDll)
            'IMPORTANT: not really sure we should do this but otherwise we do not free the corresponding DLLs..
            'IMPORTANT: not any more no so sure, often bad because call fn... in a column window requires the corresponding DLLs stil be loaded..!!
        End If
        Me.disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in the above dispose(ByVal disposing As Boolean) sub.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
