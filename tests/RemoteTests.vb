Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports PelroZo.WelvaNex
Imports PelroZo.WelvaNex.WelvaNexBase
Imports WelvaNexServer
Imports Xunit

' The server stand-in, hosted in this process on a free loopback port. The remote instruments'
' event log lands in the working folder, so the tests work in a folder of their own.
Public Class ServerFixture : Implements IDisposable
    ''' <summary>
    ''' Field initialisers run before the constructor body, so the port is picked and the host
    ''' opened before the working folder changes.
    ''' </summary>
    Public ReadOnly Port As UShort = RemoteTests.FreePort()
    Public ReadOnly Host As ServiceHost = Program.Open(New WelvaNexService(), Port)
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' Saved so Dispose can restore the process-wide working folder, which would otherwise stay
    ''' pointed at a deleted folder for later tests.
    ''' </summary>
    Private ReadOnly StartFolder As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The current directory belongs to the whole process, so any relative path used anywhere
        ' in it now resolves inside this folder.
        Environment.CurrentDirectory = Folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Abort closes the host at once rather than waiting for open calls to finish.
        Host.Abort()
        Environment.CurrentDirectory = StartFolder
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' IClassFixture shares one ServerFixture, and so one host and port, across all tests in this
''' class. xUnit creates it before the first test and disposes it after the last.
''' </summary>
Public Class RemoteTests : Implements IClassFixture(Of ServerFixture)
    Private ReadOnly Server As ServerFixture

    Public Sub New(ByVal server As ServerFixture)
        Me.Server = server
    End Sub

    ' A loopback port that nothing listens on: bound once for its number, then let go.
    Friend Shared Function FreePort() As UShort
        ' Port 0 lets the system choose a free port. Its number is read from LocalEndpoint, and
        ' the listener is then stopped.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return CUShort(port)
    End Function

    Private Function Remote(ByVal type As WelvaNexType, Optional ByVal port As UShort = 0) As WelvaNexBase
        ' Port 0 means the fixture's server; R4 passes a fresh free port so that nothing answers.
        Return WelvaNexFactory.GetWelvaNex(type, True, "127.0.0.1", If(port = 0, Server.Port, port))
    End Function

    <Theory>
    <InlineData(WelvaNexType.PPMS)>
    <InlineData(WelvaNexType.VersaLab)>
    <InlineData(WelvaNexType.DynaCool)>
    <InlineData(WelvaNexType.SVSM)>
    <InlineData(WelvaNexType.OptiCool)>
    <InlineData(WelvaNexType.MPMS)>
    Public Sub R1_EveryTypeConnectsAndForwards(ByVal type As WelvaNexType)
        ' Construction already talks to the server, and R4 shows it failing at SetMultiVuType when
        ' nothing listens.
        Dim inst = Remote(type)
        Dim t, f, p, rate, maxF, minRate, maxRate As Double, tStatus As TemperatureStatus, fStatus As FieldStatus, pStatus As PositionStatus
        Assert.Equal(0, inst.SetTemperature(42, 2, TemperatureApproach.FastSettle))
        Assert.Equal(0, inst.GetTemperature(t, tStatus))
        Assert.Equal({42.0, CDbl(TemperatureStatus.Stable)}, {t, CDbl(tStatus)})
        Assert.Equal(0, inst.SetField(700, 20, FieldApproach.Linear, FieldMode.Driven))
        Assert.Equal(0, inst.GetField(f, fStatus))
        Assert.Equal(700.0, f)
        Assert.Equal(0, inst.SetPosition("Horizontal Rotator", 30, 1, PositionMode.MoveToPosition))
        Assert.Equal(0, inst.GetPosition("Horizontal Rotator", p, pStatus))
        Assert.Equal({30.0, CDbl(PositionStatus.AtTarget)}, {p, CDbl(pStatus)})
        Dim approach As Integer
        Assert.Equal(0, inst.GetTemperatureSetpoints(t, rate, approach))
        Assert.Equal({42.0, 2.0}, {t, rate})
        Assert.Equal(0, inst.GetMagnetLimits(maxF, minRate, maxRate))
        Assert.Equal(90000.0, maxF)
        Dim chamber As ChamberStatus
        ' The classic magnetometer refuses the chamber, on the server as locally.
        Dim refused = If(type = WelvaNexType.MPMS, 1, 0)
        Assert.Equal(refused, inst.SetChamber(ChamberCommand.HighVacuum))
        Assert.Equal(refused, inst.GetChamber(chamber))
        ' Release ends this client's session, and the tests call it last.
        inst.Release()
    End Sub

    <Fact>
    Public Sub R1_PpmsTextCommandsItemsAndWaitFor()
        Dim inst = Remote(WelvaNexType.PPMS)
        inst.SetTemperature(9.5, 1, TemperatureApproach.NoOvershoot)
        Dim reply As String = "", errorReply As String = "", value As Double
        Assert.Equal(0, inst.SendPPMSCommand("TEMP?", reply, errorReply, 0, 0))
        ' Through the server, TEMP? gives the same comma-joined setpoint, rate and approach as
        ' locally, with NoOvershoot as the final 1.
        Assert.Equal("9.5,1,1", reply)
        Assert.Equal(0, inst.GetPPMSItem(1, value, False))
        Assert.Equal(9.5, value)
        ' Channel 95, the highest the local decode test covers, answers with its own number
        ' through the server too.
        Assert.Equal(0, inst.GetPPMSItem(95, value, False))
        Assert.Equal(95.0, value)
        Dim watch = Stopwatch.StartNew()
        ' With delay 0 and timeout 30, the 2 to 10 second window expects a wait of at least 2
        ' seconds even when everything has already settled.
        Assert.Equal(0, inst.WaitFor(True, True, True, True, 0, 30))
        Assert.InRange(watch.Elapsed.TotalSeconds, 2, 10)
        inst.Release()
    End Sub

    <Theory>
    <InlineData(WelvaNexType.VersaLab)>
    <InlineData(WelvaNexType.DynaCool)>
    <InlineData(WelvaNexType.OptiCool)>
    Public Sub R1_PersistentIsSentAsDriven(ByVal type As WelvaNexType)
        Dim inst = Remote(type)
        Dim f, x, y, z As Double, status As FieldStatus
        inst.SetField(100, 10, FieldApproach.Linear, FieldMode.Persistent)
        inst.GetField(f, status)
        Assert.Equal(FieldStatus.StableDriven, status)
        If type = WelvaNexType.OptiCool Then
            ' Only this type is asked for the vector forms here. Cartesian and spherical sets with
            ' Persistent both read back as StableDriven.
            inst.SetFieldCartesian(1, 2, 3, 10, FieldApproach.Linear, FieldMode.Persistent)
            inst.GetFieldCartesian(x, y, z, status)
            Assert.Equal(FieldStatus.StableDriven, status)
            inst.SetFieldSpherical(1, 0, 0, 10, FieldApproach.Linear, FieldMode.Persistent)
            inst.GetFieldCartesian(x, y, z, status)
            Assert.Equal(FieldStatus.StableDriven, status)
        End If
        inst.Release()
    End Sub

    <Fact>
    Public Sub R2_VectorFieldAndCryostat()
        Dim inst = Remote(WelvaNexType.PPMS)
        Dim a, b, c As Double, status As FieldStatus, cryostat As Integer
        ' Cartesian (0, 3000, 4000) reads back with magnitude 5000, since 3000, 4000 and 5000 form
        ' a 3-4-5 triangle. The angle 36.87 is arccos(4000/5000), measured from z, and 90 is
        ' measured from x toward y because x is 0.
        Assert.Equal(0, inst.SetFieldCartesian(0, 3000, 4000, 10, FieldApproach.Linear, FieldMode.Persistent))
        Assert.Equal(0, inst.GetFieldSpherical(a, b, c, status))
        Assert.Equal({5000.0, 36.87, 90.0}, {Math.Round(a, 2), Math.Round(b, 2), Math.Round(c, 2)})
        ' Persistent is kept on this type, unlike the three types in R1_PersistentIsSentAsDriven.
        Assert.Equal(FieldStatus.StablePersistent, status)
        ' Spherical (2000, 90, 180) lies 90 degrees from z, in the xy plane, and 180 degrees from
        ' x, along -x. It gives (-2000, 0, 0), rounded to 6 places to drop floating-point residue.
        Assert.Equal(0, inst.SetFieldSpherical(2000, 90, 180, 10, FieldApproach.Linear, FieldMode.Driven))
        Assert.Equal(0, inst.GetFieldCartesian(a, b, c, status))
        Assert.Equal({-2000.0, 0.0, 0.0}, {Math.Round(a, 6), Math.Round(b, 6), Math.Round(c, 6)})
        Assert.Equal(FieldStatus.StableDriven, status)
        Assert.Equal(0, inst.SetCryostat(6))
        Assert.Equal(0, inst.GetCryostat(cryostat))
        Assert.Equal(6, cryostat)
        inst.Release()
    End Sub

    <Fact>
    Public Sub R3_SdoThroughTheServer()
        ' Values written through a local instrument are read through a remote one of another type.
        ' This passes because the server runs in this process and reaches the same store.
        Dim local = LocalTests.Local(WelvaNexType.PPMS)
        local.WriteSDO_S16(6, &H3000, 1, -1234)
        local.WriteSDO_String(6, &H3000, 2, "probe B")
        Dim inst = Remote(WelvaNexType.SVSM)
        Assert.Equal(CShort(-1234), inst.ReadSDO_S16(6, &H3000, 1))
        Assert.Equal("probe B", inst.ReadSDO_String(6, &H3000, 2))
        ' The remote instrument does not forward SDO writes, so WriteSDO_U8 throws
        ' NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Sub() inst.WriteSDO_U8(6, &H3000, 3, 1))
        inst.Release()
    End Sub

    <Fact>
    Public Sub R4_NoServerFailsAfterThreeAttempts()
        Dim watch = Stopwatch.StartNew()
        ' Nothing listens on a fresh free port, so construction fails. ThrowsAny accepts the
        ' exception's derived type, which is then checked by name.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Remote(WelvaNexType.PPMS, FreePort()))
        Assert.True(ex.GetType().Name = "WelvaNexCommException", ex.ToString())
        Assert.Equal("SetMultiVuType failed after 3 retries.", ex.Message)
        Assert.IsAssignableFrom(Of CommunicationException)(ex.InnerException)
        ' The three attempts take at least 3 seconds in all.
        Assert.True(watch.Elapsed.TotalSeconds >= 3)
        ' On Linux, where NativeTests reads /proc, this Windows-style path is a plain relative
        ' file name. It therefore lands in the fixture's temporary working folder.
        Assert.Contains("Connection attempt 3 of 3 failed.", File.ReadAllText("C:\QDLogs\WelvaNex\Event.log"))
    End Sub
End Class
