Option Strict Off
Imports System.Runtime.InteropServices

''' <summary>
''' Loads MagnetStateMachine.dll and exposes its field functions as Cdecl delegates.
''' </summary>
Public Class QDMagnetStateMachineInterface
    Inherits QDStateMachineBase

    ''' <summary>
    ''' vi_field_subsys is first, so its value is 0. As an enum with the default Integer base, it
    ''' passes to native code as a 4-byte integer when sent by value.
    ''' </summary>
    Public Enum vi_mag_subsystems_type
        vi_field_subsys
        ''' <summary>
        ''' Its value, 1, equals the count of members before it.
        ''' </summary>
        vi_num_mag_subsystems
    End Enum

    ''' <summary>
    ''' Numbered from STATUS_UNKNOWN = 0 to STATUS_GENERAL_FAILURE = 15. Position gives each value,
    ''' so order must not change.
    ''' </summary>
    Public Enum vi_magstat_type
        STATUS_UNKNOWN
        STATUS_PERSISTENT
        STATUS_WARMING
        STATUS_COOLING
        STATUS_HOLDING
        STATUS_ITERATE
        STATUS_CHARGING
        STATUS_DISCHARGING
        STATUS_QUENCH
        STATUS_CURRENT_ERROR
        STATUS_SWITCH_ERROR1
        STATUS_QUENCH_UNCONTROLLED
        STATUS_CURRENT_ERROR2
        STATUS_STATUS13
        STATUS_PSU_ERROR
        STATUS_GENERAL_FAILURE
    End Enum

    ''' <summary>
    ''' Each fn field stays Nothing until the constructor binds it, so it can be called only on an
    ''' instance whose constructor returned without throwing.
    ''' </summary>
    Public fnMagnetCtrl_DiagGetStatus As MagnetCtrl_DiagGetStatus
    ''' <summary>
    ''' status and timeStamp are ByRef, so native code gets their addresses and writes the results
    ''' there. The Integer return is the call's own result. status is a plain Integer, so callers
    ''' cast it to vi_magstat_type to read it by name.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function MagnetCtrl_DiagGetStatus(ByVal subsystem_no As vi_mag_subsystems_type, ByRef status As Integer, ByRef timeStamp As Double) As Integer

    Public fnMagnetCtrl_GetFieldReadBack As MagnetCtrl_GetFieldReadBack
    ''' <summary>
    ''' field is a 4-byte Single written through its address, and the timestamp is an 8-byte Double.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function MagnetCtrl_GetFieldReadBack(ByRef field As Single, ByRef timeStamp As Double) As Integer

    Public fnMagnetCtrl_SetFieldTarget As MagnetCtrl_SetFieldTarget
    ''' <summary>
    ''' Every argument passes by value: two Singles, then three Bytes that are each one byte wide.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function MagnetCtrl_SetFieldTarget(ByVal target As Single, ByVal rate As Single, ByVal approachMode As Byte, ByVal endMode As Byte, ByVal driveMode As Byte) As Integer

    Public fnMagnetCtrl_GetLimits As MagnetCtrl_GetLimits
    ''' <summary>
    ''' Marshalling pairs arguments by position, not by name, so these five ByRef outputs must keep
    ''' the native parameter order.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function MagnetCtrl_GetLimits(ByRef maxSetPoint As Single, ByRef maxRate As Single, ByRef maxAppMode As Byte, ByRef minSetPoint As Single, ByRef minRate As Single) As Integer


    ''' <summary>
    ''' Throws DllNotFoundException or MissingMethodException, like the other state machine
    ''' constructors.
    ''' </summary>
    Public Sub New()
        ' pFunc is reused for each export lookup, and each address is checked against Zero before
        ' it becomes a delegate.
        Dim pFunc As IntPtr

        ' Win32 LoadLibrary returns a null handle when the DLL cannot be loaded, and the next
        ' check turns that into an exception.
        pDll = LoadLibrary("MagnetStateMachine.dll")
        If pDll = System.IntPtr.Zero Then
            Throw New System.DllNotFoundException
        End If

        pFunc = GetProcAddress(pDll, "fnMagnetCtrl_DiagGetStatus")
        If pFunc = IntPtr.Zero Then
            ' The library is released before throwing, so the load made above is undone when a
            ' lookup fails.
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        ' GetDelegateForFunctionPointer returns a general Delegate. Assigning it to a typed field
        ' compiles only because Option Strict is Off, and the conversion is checked at run time.
        fnMagnetCtrl_DiagGetStatus = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(MagnetCtrl_DiagGetStatus))

        ' GetProcAddress matches names case-sensitively. This string must keep the export's
        ' spelling, "Readback", not the field's "ReadBack".
        pFunc = GetProcAddress(pDll, "fnMagnetCtrl_GetFieldReadback")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnMagnetCtrl_GetFieldReadBack = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(MagnetCtrl_GetFieldReadBack))

        pFunc = GetProcAddress(pDll, "fnMagnetCtrl_SetFieldTarget")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnMagnetCtrl_SetFieldTarget = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(MagnetCtrl_SetFieldTarget))


        pFunc = GetProcAddress(pDll, "fnMagnetCtrl_GetLimits")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        ' Once this line runs, all four fn fields are set, so callers may use any of them.
        fnMagnetCtrl_GetLimits = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(MagnetCtrl_GetLimits))


    End Sub

End Class
