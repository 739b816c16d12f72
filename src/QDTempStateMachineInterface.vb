' Loads TempStateMachine.dll when constructed and binds six of its exports to delegate fields:
' temperature readback, per-thermometer diagnostics, control status, limits, and setting and
' reading the setpoint. Each lookup is checked in turn, and the first missing export frees the
' module and throws MissingMethodException, so a constructed object has all six bound. The handle
' is kept in pDll of QDStateMachineBase, and its Dispose unloads the module that the delegates
' point into. Option Strict Off allows the untyped Delegate results to be stored in the typed
' fields.
Option Strict Off
Imports System.Runtime.InteropServices

Public Class QDTempStateMachineInterface
    Inherits QDStateMachineBase

    Public Sub New()
        Dim pFunc As IntPtr

        ' LoadLibrary returns IntPtr.Zero when the DLL cannot be found or loaded, and that becomes
        ' a DllNotFoundException thrown without a file name.
        pDll = LoadLibrary("TempStateMachine.dll")
        If pDll = System.IntPtr.Zero Then
            Throw New System.DllNotFoundException
        End If

        pFunc = GetProcAddress(pDll, "fnTempCtrl_GetTemperatureReadback")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnTempCtrl_GetTemperatureReadback = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(TempCtrl_GetTemperatureReadback))

        pFunc = GetProcAddress(pDll, "fnTempCtrl_DiagGetTemperature")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnTempCtrl_DiagGetTemperature = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(TempCtrl_DiagGetTemperature))

        pFunc = GetProcAddress(pDll, "fnTempCtrl_GetTempControlStatus")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnTempCtrl_GetTempControlStatus = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(TempCtrl_GetTempControlStatus))

        pFunc = GetProcAddress(pDll, "fnTempCtrl_GetTempLimits")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnTempCtrl_GetTempLimits = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(TempCtrl_GetTempLimits))

        pFunc = GetProcAddress(pDll, "fnTempCtrl_SetTemperatureTarget")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnTempCtrl_SetTemperatureTarget = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(TempCtrl_SetTemperatureTarget))

        pFunc = GetProcAddress(pDll, "fnTempCtrl_GetTemperatureTarget")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnTempCtrl_GetTemperatureTarget = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(TempCtrl_GetTemperatureTarget))
    End Sub

    ''' <summary>
    ''' Values run from 0 (vi_unknown_stat) to 8 (vi_error_stat) and come back from native code
    ''' through GetTempControlStatus as an Integer, so the order fixes which number maps to which
    ''' state.
    ''' </summary>
    Public Enum vi_tempstat_type
        vi_unknown_stat
        vi_unplugged_stat
        vi_standby_stat
        vi_chasing_stat
        vi_tracking_stat
        vi_near_stat
        vi_stable_stat
        vi_openloop_stat
        vi_error_stat
    End Enum

    ''' <summary>
    ''' vi_num_temp_thermometers equals 4, the count of the thermometer values before it.
    ''' </summary>
    Public Enum vi_temp_therm_type
        vi_block_thermometer
        vi_neck_thermometer
        vi_high_neck_thermometer
        vi_user_thermometer
        vi_num_temp_thermometers
    End Enum

    ''' <summary>
    ''' This field is Private, unlike the other delegate fields, so only code inside this class can
    ''' call the readback export. The export returns the temperature and a Double timestamp through
    ''' ByRef arguments.
    ''' </summary>
    Private fnTempCtrl_GetTemperatureReadback As TempCtrl_GetTemperatureReadback
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function TempCtrl_GetTemperatureReadback(ByRef temp As Single, ByRef timestamp As Double) As Integer
    Public fnTempCtrl_DiagGetTemperature As TempCtrl_DiagGetTemperature
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function TempCtrl_DiagGetTemperature(ByVal therm_no As vi_temp_therm_type, ByRef temp As Single) As Integer
    Public fnTempCtrl_GetTempControlStatus As TempCtrl_GetTempControlStatus
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function TempCtrl_GetTempControlStatus(ByRef status As vi_tempstat_type) As Integer
    Public fnTempCtrl_GetTempLimits As TempCtrl_GetTempLimits
    ''' <summary>
    ''' All five limits come back through ByRef arguments. The maximum approach mode is a single
    ''' Byte, the same type that the set and get target calls use for approachMode.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function TempCtrl_GetTempLimits(ByRef maxSetPoint As Single, ByRef maxRate As Single, ByRef MaxAppMode As Byte, ByRef minSetPoint As Single, ByRef minRate As Single) As Integer

    Public fnTempCtrl_SetTemperatureTarget As TempCtrl_SetTemperatureTarget
    ''' <summary>
    ''' Target, rate and approach mode are passed by value, mirroring the ByRef triple that
    ''' GetTemperatureTarget reads back.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function TempCtrl_SetTemperatureTarget(ByVal target As Single, ByVal rate As Single, ByVal approachMode As Byte) As Integer
    Public fnTempCtrl_GetTemperatureTarget As TempCtrl_GetTemperatureTarget
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function TempCtrl_GetTemperatureTarget(ByRef target As Single, ByRef rate As Single, ByRef approachMode As Byte) As Integer
End Class
