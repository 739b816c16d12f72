' Turns an instrument type and a local or remote choice into a concrete WelvaNexBase object. Local
' requests get the plain instrument class, and remote ones get its Remote counterpart, built with
' the address and port passed in.
Imports System.ServiceModel
Imports PelroZo.WelvaNex.LocalWelvaNexClasses
Imports PelroZo.WelvaNex.RemoteWelvaNexClasses
Imports PelroZo.WelvaNex.WelvaNexBase

Public Class WelvaNexFactory
    ' default port number for remote connection to the WelvaNex
    Const DEFAULT_PORT_NUMBER As UInt16 = 11000
    ''' <summary>
    ''' Nothing to set up; GetWelvaNex is Shared, so callers need no factory instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' ipAddress and portNum are used only when Remote is True; by default the remote object
    ''' targets the local machine on DEFAULT_PORT_NUMBER.
    ''' </summary>
    Public Overloads Shared Function GetWelvaNex(InstrumentType As WelvaNexBase.WelvaNexType, Remote As Boolean,
                                                     Optional ByVal ipAddress As String = "127.0.0.1",
                                                     Optional ByVal portNum As UInt16 = DEFAULT_PORT_NUMBER) As WelvaNexBase
        If Not Remote Then
            Select Case InstrumentType
                Case WelvaNexType.PPMS : Return New PPMS
                Case WelvaNexType.VersaLab : Return New VersaLab

                Case WelvaNexType.DynaCool : Return New DynaCool
                Case WelvaNexType.SVSM : Return New SVSM
                Case WelvaNexType.OptiCool : Return New OptiCool
                Case WelvaNexType.MPMS : Return New MPMS
                ' Any other value, such as an integer cast to WelvaNexType, yields a local PPMS
                ' instead of an error; the remote branch falls back to RemotePPMS the same way.
                Case Else : Return New PPMS
            End Select
        Else
            Select Case InstrumentType
                Case WelvaNexType.PPMS : Return New RemotePPMS(ipAddress, portNum)
                Case WelvaNexType.VersaLab : Return New RemoteVersaLab(ipAddress, portNum)
                Case WelvaNexType.DynaCool : Return New RemoteDynaCool(ipAddress, portNum)
                Case WelvaNexType.SVSM : Return New RemoteSVSM(ipAddress, portNum)
                Case WelvaNexType.OptiCool : Return New RemoteOptiCool(ipAddress, portNum)
                Case WelvaNexType.MPMS : Return New RemoteMPMS(ipAddress, portNum)
                Case Else : Return New RemotePPMS(ipAddress, portNum)
            End Select
        End If
    End Function

End Class
