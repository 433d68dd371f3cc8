<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service run in this process through its own OnStart, OnPause, OnContinue and OnStop, with
''' its settings in Application.StartupPath pointed at loopback and a free port. A socket on
''' MessengerPorts.Server stands for the console.
''' </summary>
Public Class ServiceTests
    Implements IDisposable
    ''' <summary>
    ''' Subclass that exposes the protected lifecycle handlers, so each test can drive start, pause,
    ''' continue and stop directly in this process.
    ''' </summary>
    Private Class TestedService : Inherits Global.RallaLio.TFTP.Service.RallaLioTFTP
        Public Sub StartService()
            OnStart(Nothing)
        End Sub
        Public Sub PauseService()
            OnPause()
        End Sub
        Public Sub ContinueService()
            OnContinue()
        End Sub
        Public Sub StopService()
            OnStop()
        End Sub
    End Class
    ''' <summary>
    ''' Binds the Server messenger port so the service's log datagrams arrive here; a second test
    ''' bound to it at the same time would fail, which is why test parallelization is turned off.
    ''' </summary>
    Private ReadOnly sv_Console As New UdpClient(New IPEndPoint(IPAddress.Loopback, Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.MessengerPorts.Server))
    Private ReadOnly sv_Settings As New AppSettings(System.Windows.Forms.Application.StartupPath)
    Private ReadOnly sv_Service As New TestedService()
    ''' <summary>
    ''' FreePort binds port 0 and releases it again, so the port is only known to be free at that
    ''' moment, not reserved.
    ''' </summary>
    Private ReadOnly sv_Port As Integer = FreePort()
    ''' <summary>
    ''' Tells Dispose whether the service still needs stopping; StopFreesThePorts clears it after
    ''' stopping the service itself.
    ''' </summary>
    Private sv_Running As Boolean = True

    Public Sub New()
        ' With this timeout, Receive throws a SocketException after 3 seconds instead of blocking,
        ' which is how AssertLogged fails when an expected line never comes.
        sv_Console.Client.ReceiveTimeout = 3000
        sv_Settings.TFTPSettings.ServerIP = IPAddress.Parse("127.0.0.1")
        sv_Settings.TFTPSettings.ServerPort = sv_Port
        ' Settings must be saved before StartService, because start loads them from disk.
        sv_Settings.SaveSettings(SettingsType.TFTPSettings)
        ' Five bytes, which the pause and config tests check as the length read back.
        File.WriteAllText(sv_Settings.TFTPSettings.ServerDirectory & "\hello.txt", "hello")
        sv_Service.StartService()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If sv_Running = True Then sv_Service.StopService()
        sv_Console.Close()
    End Sub

    ''' <summary>
    ''' Waits for the console line that ends with text, and fails when none comes.
    ''' </summary>
    Private Sub AssertLogged(ByVal text As String)
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        Do
            Dim dgram() As Byte = sv_Console.Receive(ep)
            ' Every datagram on this socket must carry the LogUpdate type byte, or the test fails.
            Assert.Equal(Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.PacketTypes.LogUpdate, dgram(0))
            ' Skips the type byte and drops non-matching lines, so expected lines must be asserted
            ' in the order the service sends them.
            If System.Text.Encoding.UTF8.GetString(dgram, 1, dgram.Length - 1).EndsWith(text) Then Exit Do
        Loop
    End Sub

    <Fact> Public Sub StartServesFilesAndReportsToTheConsole()
        AssertLogged("Loading settings.")
        AssertLogged("RallaLio Windows Service started.")
        Assert.Equal("hello", System.Text.Encoding.ASCII.GetString(ReadFile(sv_Port, "hello.txt")))
        AssertLogged("For File: hello.txt" & ControlChars.NewLine & "Request received.")
        AssertLogged("Session ended.")
    End Sub

    <Fact> Public Sub PauseStopsTheServerAndContinueRebuildsIt()
        sv_Service.PauseService()
        ' While paused nothing answers the request, so the client's receive fails with a
        ' SocketException.
        Assert.Throws(Of SocketException)(Sub() ReadFile(sv_Port, "hello.txt"))
        sv_Service.ContinueService()
        Assert.Equal(5, ReadFile(sv_Port, "hello.txt").Length)
        AssertLogged("TFTP Server restarted.  Service Continuing")
    End Sub

    <Fact> Public Sub StopFreesThePorts()
        sv_Service.StopService()
        sv_Running = False
        AssertLogged("RallaLio Windows Service stopped.")
        ' Binding succeeds only if the service has released the port; otherwise the constructor
        ' throws.
        Call New UdpClient(New IPEndPoint(IPAddress.Loopback, sv_Port)).Close()
        Call New UdpClient(New IPEndPoint(IPAddress.Loopback, Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.MessengerPorts.Client)).Close()
    End Sub

    <Fact> Public Sub ConfigUpdateMovesTheServerToTheNewPort()
        Dim newport As Integer = FreePort()
        sv_Settings.TFTPSettings.ServerPort = newport
        sv_Settings.SaveSettings(SettingsType.TFTPSettings)
        Using console As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            console.Client.ReceiveTimeout = 3000
            console.Send(New Byte() {Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.PacketTypes.ConfigUpdate}, 1, New IPEndPoint(IPAddress.Loopback, Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.MessengerPorts.Client))
            ' The service must answer the one-byte ConfigUpdate with exactly one ACK byte.
            Assert.Equal(New Byte() {Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.PacketTypes.ACK}, console.Receive(New IPEndPoint(IPAddress.Any, 0)))
        End Using
        AssertLogged("Configuration update finished.")
        Assert.Equal(5, ReadFile(newport, "hello.txt").Length)
        ' The old port must no longer be served.
        Assert.Throws(Of SocketException)(Sub() ReadFile(sv_Port, "hello.txt"))
    End Sub

    <Fact> Public Sub InstallerRegistersTheServiceUnderItsOwnName()
        ' Single fails unless the installer holds exactly one ServiceInstaller.
        Assert.Equal(sv_Service.ServiceName, New Global.RallaLio.TFTP.Service.ProjectInstaller().Installers.OfType(Of System.ServiceProcess.ServiceInstaller)().Single().ServiceName)
    End Sub
End Class
