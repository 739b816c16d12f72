' Declares the Win32 kernel32 calls that the state machine classes use to load a DLL, look up an
' export by name and unload it.
Option Strict Off
Option Explicit On
Imports System

Friend Module NativeMethods
    Public Declare Ansi Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal dllToLoad As String) As IntPtr
    Public Declare Ansi Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal procedureName As String) As IntPtr
    Public Declare Ansi Function FreeLibrary Lib "kernel32" (ByVal hModule As IntPtr) As Boolean
End Module
