' Loads DewarStateMachine.dll at construction and binds three of its exports (subsystem status,
' pressure readings and setting the chamber target) to public delegate fields. The module handle
' is kept in pDll from QDStateMachineBase, whose Dispose frees it, so the delegates point into
' code that is only loaded between construction and disposal. Option Strict Off lets the untyped
' Delegate returned by GetDelegateForFunctionPointer be stored in each typed field without a cast.
Option Strict Off
Imports System.Runtime.InteropServices

Public Class QDDewarStateMachineInterface
    Inherits QDStateMachineBase

    ''' <summary>
    ''' Members take the values 0 upward in order and reach the native code as Integer, so
    ''' reordering them changes which number is sent. vi_num_subsystems is the count, 6.
    ''' </summary>
    Public Enum vi_dewar_subsystems_type
        vi_chamber_subsys
        vi_cooling_loop_subsys
        vi_case_subsys
        vi_compressor_subsys
        vi_loop_liquid_subsys
        vi_startup_subsys
        vi_num_subsystems
    End Enum

    Public Enum vi_pressure_sensor_type
        vi_chamber_pressure_sensor ' Helium in the chamber interface, or the dewar under the probe
        vi_dewar_pressure_sensor ' Located just below the dewar pressure regulator
        vi_annulus_pressure_sensor
        vi_num_pressure_sensors
    End Enum

    Public Enum vi_chamber_target_type
        vi_seal_chamber_target
        vi_purge_seal_chamber_target
        vi_vent_seal_chamber_target
        vi_pump_chamber_target
        vi_vent_chamber_target
        vi_highvac_chamber_target
        vi_unknown_chamber_target
        vi_num_chamber_targets
    End Enum

    Public fnDewarCtrl_DiagGetStatus As DewarCtrl_DiagGetStatus
    ''' <summary>
    ''' The attribute tells the marshaler that the export uses the C calling convention.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function DewarCtrl_DiagGetStatus(ByVal subsystemNo As vi_dewar_subsystems_type, ByRef status As Integer) As Integer

    Public fnDewarCtrl_DiagGetPressure As DewarCtrl_DiagGetPressure
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function DewarCtrl_DiagGetPressure(ByVal pressureSensorNo As vi_pressure_sensor_type, ByRef pressure As Single) As Integer


    Public fnDewarCtrl_SetChamberTargetState As DewarCtrl_SetChamberTargetState
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Function DewarCtrl_SetChamberTargetState(ByVal chamberState As vi_chamber_target_type) As Integer

    Public Sub New()

        Dim pFunc As IntPtr

        ' On every later failure the handle is freed before throwing, so a failed constructor
        ' leaves no module loaded by this call.
        pDll = LoadLibrary("DewarStateMachine.dll")
        If pDll = System.IntPtr.Zero Then
            Throw New System.DllNotFoundException
        End If

        ' Exports are looked up by these exact strings, so each must match a name the DLL exports.
        pFunc = GetProcAddress(pDll, "fnDewarCtrl_DiagGetStatus")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnDewarCtrl_DiagGetStatus = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(DewarCtrl_DiagGetStatus))


        pFunc = GetProcAddress(pDll, "fnDewarCtrl_DiagGetPressure")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnDewarCtrl_DiagGetPressure = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(DewarCtrl_DiagGetPressure))

        pFunc = GetProcAddress(pDll, "fnDewarCtrl_SetChamberTargetState")
        If pFunc = IntPtr.Zero Then
            Call FreeLibrary(pDll)
            Throw New System.MissingMethodException
        End If
        fnDewarCtrl_SetChamberTargetState = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(pFunc, GetType(DewarCtrl_SetChamberTargetState))

    End Sub
End Class
