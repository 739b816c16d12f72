' Stand-in for the remote instrument server: hosts the service on 127.0.0.1 at the path and with
' the binding the library's remote instruments use, on the port given (default 11000), until
' Enter or a signal ends it.
Imports System.ServiceModel

Public Module Program
    Public Const SERVICE_PATH As String = "/WelvaNexServer/Service/WelvaNexService"

    Public Function Open(ByVal service As WelvaNexService, ByVal port As UShort) As ServiceHost
        Dim host As New ServiceHost(service)
        Dim binding As New NetTcpBinding(SecurityMode.None) With {.HostNameComparisonMode = HostNameComparisonMode.Exact}
        host.AddServiceEndpoint(GetType(PelroZo.WelvaNex.IRemoteWelvaNex), binding, "net.tcp://127.0.0.1:" & port & SERVICE_PATH)
        host.Open()
        Return host
    End Function

    Public Function Main(ByVal args As String()) As Integer
        Dim port As UShort = If(args.Length > 0, CUShort(args(0)), 11000US)
        Dim host = Open(New WelvaNexService(), port)
        Console.WriteLine("WelvaNexServer stand-in listening on net.tcp://127.0.0.1:" & port & SERVICE_PATH)
        ' Without a console to read (standard input closed) it serves until a signal ends it.
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        host.Close()
        Return 0
    End Function
End Module
