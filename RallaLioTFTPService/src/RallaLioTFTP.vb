' Runs a TFTP server as a Windows service and reports each server event to a console as a
' timestamped text message sent through a UDP messenger client. OnStart creates the messenger
' first, then loads settings from the executable's folder, then builds the server from those
' settings. Pause disposes both objects, and continue rebuilds them from the settings already in
' memory. A ConfigUpdate from the console reloads the TFTP and IO settings and replaces the
' running server. Every handler in the TFTP Messages region only formats text and passes it to
' SendLogUpdate, so all output depends on the messenger being alive.
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class RallaLioTFTP
    Inherits System.ServiceProcess.ServiceBase

    Private WithEvents tftp_Server As RalneNix.TFTP.Server
    ''' <summary>
    ''' While this is Nothing, SendLogUpdate fails; while it is disposed, ConfigUpdate cannot
    ''' arrive. OnStart creates it and OnContinue recreates it.
    ''' </summary>
    Private WithEvents ServiceMessenger As Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.Client

#Region " Windows Form Designer generated code "

    'This call is required by the Windows Form Designer.
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'RallaLioTFTP
        '
        Me.CanHandlePowerEvent = True
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "RallaLioTFTP"

    End Sub

#End Region
    ''' <summary>
    ''' Loaded once in OnStart. OnContinue reuses it unchanged, and in this class only the
    ''' ConfigUpdate handler reloads parts of it, so each new server starts from whatever this
    ''' object holds at that moment.
    ''' </summary>
    Friend AppSettings As Global.RallaLio.TFTP.RalneNix.VBSettings.AppSettings

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New RallaLioTFTP}

        ' ServiceBase.Run hands these objects to the service control manager and blocks until they
        ' stop, so the process must be launched by that manager rather than run directly.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Dispose of program resources as needed.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The messenger must exist before the first SendLogUpdate on the next line, because that
        ' method calls it directly.
        Me.ServiceMessenger = New Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.Client(True) ' We create a new Service Messenger Client here

        SendLogUpdate("RallaLio Windows Service starting.  Loading settings.")
        ' Application.StartupPath comes from System.Windows.Forms, which is why that namespace is
        ' imported. Settings are therefore found relative to the service executable's folder, not
        ' the process working directory.
        Me.AppSettings = New Global.RallaLio.TFTP.RalneNix.VBSettings.AppSettings(Application.StartupPath)

        SendLogUpdate("RallaLio Windows Service starting.  Starting TFTP Server.")
        'Return the TFTP server to its prior state
        Me.tftp_Server = New RalneNix.TFTP.Server(AppSettings.TFTPSettings.ServerDirectory, AppSettings.TFTPSettings.ServerOverwrite, AppSettings.TFTPSettings.ServerIP, AppSettings.TFTPSettings.ServerPort, AppSettings.TFTPSettings.IPSecurity, AppSettings.TFTPSettings.IPAllowed, AppSettings.TFTPSettings.IPDenied)

        SendLogUpdate("RallaLio Windows Service started.")
    End Sub

    ''' <summary>
    ''' Returning True accepts every power broadcast without acting on it, so the server and
    ''' messenger keep running through power notifications.
    ''' </summary>
    Protected Overrides Function OnPowerEvent(ByVal powerStatus As System.ServiceProcess.PowerBroadcastStatus) As Boolean
        'We're ignoring power events.
        Return True
    End Function

    Protected Overrides Sub OnPause()
        ' Logging happens first because once the messenger is disposed two lines below,
        ' SendLogUpdate has nowhere to send.
        SendLogUpdate("Service Paused")
        ' While paused no server instance is serving requests. This one is not reused, so
        ' OnContinue must construct a fresh one.
        Me.tftp_Server.Dispose()
        Me.ServiceMessenger.Dispose()

        MyBase.OnPause()
    End Sub

    Protected Overrides Sub OnContinue()
        ' Rebuilt first because OnPause disposed the previous client and the log call that follows
        ' needs a live one. No messenger exists during the pause, so a console config update sent
        ' then is not received, and the server below is built from the settings held before the
        ' pause.
        Me.ServiceMessenger = New Global.RallaLio.TFTP.RalneNix.UDP.ServiceMessenger.Client(True) ' We create a new Service Messenger Client here
        SendLogUpdate("Service Continuing From Pause State; restarting TFTP Server")
        Me.tftp_Server = New RalneNix.TFTP.Server(AppSettings.TFTPSettings.ServerDirectory, AppSettings.TFTPSettings.ServerOverwrite, AppSettings.TFTPSettings.ServerIP, AppSettings.TFTPSettings.ServerPort, AppSettings.TFTPSettings.IPSecurity, AppSettings.TFTPSettings.IPAllowed, AppSettings.TFTPSettings.IPDenied)
        SendLogUpdate("TFTP Server restarted.  Service Continuing")
        MyBase.OnContinue()
    End Sub

    Protected Overrides Sub OnStop()
        ' The stop order is: log, dispose the server, log again, then dispose the messenger. The
        ' last message can only go out while the messenger is still alive.
        SendLogUpdate("RallaLio Windows Service stopping.  Shutting down TFTP Server.")

        ' Shutdown the Server
        Me.tftp_Server.Dispose()

        SendLogUpdate("RallaLio Windows Service stopped.")

        ' Shutdown the messenger service
        Me.ServiceMessenger.Dispose()

        ' Force a garbage collection so that everything shuts down properly
        GC.Collect()
    End Sub

    ' If a config update is received, we restart the TFTP server here
    Private Sub ServiceMessenger_ConfigUpdate() Handles ServiceMessenger.ConfigUpdate
        ' This is logged before any reload step, so the console learns the update arrived even if
        ' a later step throws.
        SendLogUpdate("Configuration update received from console.")

        ' We re-load the App Settings: the TFTP settings, then the IO settings
        Me.AppSettings.LoadSettings(Global.RallaLio.TFTP.RalneNix.VBSettings.SettingsType.TFTPSettings)
        Me.AppSettings.LoadSettings(Global.RallaLio.TFTP.RalneNix.VBSettings.SettingsType.IOSettings)

        SendLogUpdate("Configuration update processing.  Restarting TFTP Server.")
        ' The old server is disposed before its replacement is constructed, so two instances never
        ' run at once on the configured IP and port. The replacement reads the freshly reloaded
        ' TFTPSettings.
        Me.tftp_Server.Dispose()
        Me.tftp_Server = New RalneNix.TFTP.Server(AppSettings.TFTPSettings.ServerDirectory, AppSettings.TFTPSettings.ServerOverwrite, AppSettings.TFTPSettings.ServerIP, AppSettings.TFTPSettings.ServerPort, AppSettings.TFTPSettings.IPSecurity, AppSettings.TFTPSettings.IPAllowed, AppSettings.TFTPSettings.IPDenied)
        SendLogUpdate("Configuration update finished.")
    End Sub

    ''' <summary>
    ''' Every log line in the service funnels through here. For that reason each lifecycle method
    ''' recreates the messenger before its first log call and logs before disposing it.
    ''' </summary>
    Private Sub SendLogUpdate(ByVal logtext As String)
        Dim logmessage As String

        ' Produces "[MM-dd-yyyy HH:mm:ss]" with a 24-hour clock, a line break, then the text.
        logmessage = "[" & Format(Date.Now, "MM-dd-yyyy HH:mm:ss") & "]" & ControlChars.NewLine & logtext
        ' One messenger send per call. Multi-line texts built by the handlers below travel as a
        ' single message, with the timestamp line first.
        ServiceMessenger.Send_LogUpdate(logmessage)

    End Sub

#Region "TFTP Messages"

    ''' <summary>
    ''' The endpoint and file name are taken from the incoming request packet rather than a session
    ''' object. The resulting text is the timestamp line, then the sender as address:port, then the
    ''' file name, then the server's status message.
    ''' </summary>
    Private Sub RRQIn(ByVal RRQPacket As RalneNix.TFTP.RRQ_Packet, ByVal statusmessage As String) Handles tftp_Server.RRQSessionRequested
        SendLogUpdate("TFTP RRQ From: " & RRQPacket.RemoteIPEndPoint.Address.ToString & ":" & RRQPacket.RemoteIPEndPoint.Port.ToString & ControlChars.NewLine & "For File: " & RRQPacket.FileName & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' Unlike RRQIn, this reads the file name and endpoint from the session object rather than the
    ''' request packet.
    ''' </summary>
    Private Sub RRQStarted(ByVal RRQSession As RalneNix.TFTP.RRQSession, ByVal statusmessage As String) Handles tftp_Server.RRQSessionStarted
        SendLogUpdate("Sending File: " & RRQSession.FileName & ControlChars.NewLine & "To: " & RRQSession.RemoteIPEndPoint.Address.ToString & ":" & RRQSession.RemoteIPEndPoint.Port.ToString & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' The error code appears once concatenated by &amp; and again converted to UInt16 in
    ''' parentheses, followed by the message text on its own line. The remote endpoint and file come
    ''' from the session the error belongs to.
    ''' </summary>
    Private Sub RRQErrIn(ByVal RRQSession As RalneNix.TFTP.RRQSession, ByVal ERRPacket As RalneNix.TFTP.ERR_Packet, ByVal statusmessage As String) Handles tftp_Server.RRQErrorReceived
        Dim line1 As String
        Dim line2 As String

        line1 = "TFTP Error Received From: " & RRQSession.RemoteIPEndPoint.Address.ToString & ":" & RRQSession.RemoteIPEndPoint.Port.ToString & " during transfer of " & RRQSession.FileName
        line2 = "Error Code: " & ERRPacket.ErrorCode & " (" & CType(ERRPacket.ErrorCode, UInt16) & ") " & ControlChars.NewLine & "Error Message: " & ERRPacket.ErrorMessage
        SendLogUpdate(line1 & ControlChars.NewLine & line2 & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' Same layout as RRQErrIn, but for an error packet the server itself sent during a read
    ''' transfer.
    ''' </summary>
    Private Sub RRQErrOut(ByVal RRQSession As RalneNix.TFTP.RRQSession, ByVal ERRPacket As RalneNix.TFTP.ERR_Packet, ByVal statusmessage As String) Handles tftp_Server.RRQErrorSent
        Dim line1 As String
        Dim line2 As String

        line1 = "TFTP Error Generated In Server While Sending " & RRQSession.FileName & " to " & RRQSession.RemoteIPEndPoint.Address.ToString & ":" & RRQSession.RemoteIPEndPoint.Port.ToString
        line2 = "Error Code: " & ERRPacket.ErrorCode & " (" & CType(ERRPacket.ErrorCode, UInt16) & ") " & ControlChars.NewLine & "Error Message: " & ERRPacket.ErrorMessage
        SendLogUpdate(line1 & ControlChars.NewLine & line2 & ControlChars.NewLine & statusmessage)
    End Sub

    Private Sub RRQFinished(ByVal RRQSession As RalneNix.TFTP.RRQSession, ByVal statusmessage As String) Handles tftp_Server.RRQSessionFinished
        SendLogUpdate("TFTP RRQ Transfer Of File: " & RRQSession.FileName & ControlChars.NewLine & "Completed To: " & RRQSession.RemoteIPEndPoint.Address.ToString & ":" & RRQSession.RemoteIPEndPoint.Port.ToString & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' Mirrors RRQIn for write requests: the endpoint and file name are taken from the incoming
    ''' packet rather than a session.
    ''' </summary>
    Private Sub WRQIn(ByVal WRQPacket As RalneNix.TFTP.WRQ_Packet, ByVal statusmessage As String) Handles tftp_Server.WRQSessionRequested
        SendLogUpdate("TFTP WRQ From: " & WRQPacket.RemoteIPEndPoint.Address.ToString & ":" & WRQPacket.RemoteIPEndPoint.Port.ToString & ControlChars.NewLine & "For File: " & WRQPacket.FileName & ControlChars.NewLine & statusmessage)
    End Sub

    Private Sub WRQStarted(ByVal WRQSession As RalneNix.TFTP.WRQSession, ByVal statusmessage As String) Handles tftp_Server.WRQSessionStarted
        SendLogUpdate("Receiving File: " & WRQSession.FileName & ControlChars.NewLine & "To: " & WRQSession.RemoteIPEndPoint.Address.ToString & ":" & WRQSession.RemoteIPEndPoint.Port.ToString & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' An error received from the client during a write transfer, formatted exactly like RRQErrIn.
    ''' </summary>
    Private Sub WRQErrIn(ByVal WRQSession As RalneNix.TFTP.WRQSession, ByVal ERRPacket As RalneNix.TFTP.ERR_Packet, ByVal statusmessage As String) Handles tftp_Server.WRQErrorReceived
        Dim line1 As String
        Dim line2 As String

        line1 = "TFTP Error Received From: " & WRQSession.RemoteIPEndPoint.Address.ToString & ":" & WRQSession.RemoteIPEndPoint.Port.ToString & " during transfer of " & WRQSession.FileName
        line2 = "Error Code: " & ERRPacket.ErrorCode & " (" & CType(ERRPacket.ErrorCode, UInt16) & ") " & ControlChars.NewLine & "Error Message: " & ERRPacket.ErrorMessage
        SendLogUpdate(line1 & ControlChars.NewLine & line2 & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' An error the server sent during a write transfer. The text layout matches RRQErrOut word for
    ''' word, apart from the session type supplied.
    ''' </summary>
    Private Sub WRQErrSent(ByVal WRQSession As RalneNix.TFTP.WRQSession, ByVal ERRPacket As RalneNix.TFTP.ERR_Packet, ByVal statusmessage As String) Handles tftp_Server.WRQErrorSent
        Dim line1 As String
        Dim line2 As String

        line1 = "TFTP Error Generated In Server While Sending " & WRQSession.FileName & " to " & WRQSession.RemoteIPEndPoint.Address.ToString & ":" & WRQSession.RemoteIPEndPoint.Port.ToString
        line2 = "Error Code: " & ERRPacket.ErrorCode & " (" & CType(ERRPacket.ErrorCode, UInt16) & ") " & ControlChars.NewLine & "Error Message: " & ERRPacket.ErrorMessage
        SendLogUpdate(line1 & ControlChars.NewLine & line2 & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' Worded "Completed From" because in a write transfer the file travels from the remote
    ''' endpoint to the server.
    ''' </summary>
    Private Sub WRQFinished(ByVal WRQSession As RalneNix.TFTP.WRQSession, ByVal statusmessage As String) Handles tftp_Server.WRQSessionFinished
        SendLogUpdate("TFTP WRQ Transfer Of File: " & WRQSession.FileName & ControlChars.NewLine & "Completed From: " & WRQSession.RemoteIPEndPoint.Address.ToString & ":" & WRQSession.RemoteIPEndPoint.Port.ToString & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' The event supplies no session, so the only context logged is the packet's own endpoint, code
    ''' and message.
    ''' </summary>
    Private Sub ERRIn(ByVal ERRPacket As RalneNix.TFTP.ERR_Packet, ByVal statusmessage As String) Handles tftp_Server.ERRReceived
        Dim line1 As String
        Dim line2 As String

        line1 = "TFTP Error Packet Received From: " & ERRPacket.RemoteIPEndPoint.Address.ToString & ":" & ERRPacket.RemoteIPEndPoint.Port.ToString
        line2 = "Error Code: " & ERRPacket.ErrorCode & " (" & CType(ERRPacket.ErrorCode, UInt16) & ") " & ControlChars.NewLine & "Error Message: " & ERRPacket.ErrorMessage
        SendLogUpdate(line1 & ControlChars.NewLine & line2 & ControlChars.NewLine & statusmessage)
    End Sub

    ''' <summary>
    ''' Counterpart to ERRIn for error packets the server sent without a session; the endpoint shown
    ''' is the destination.
    ''' </summary>
    Private Sub ERRSent(ByVal ERRPacket As RalneNix.TFTP.ERR_Packet, ByVal statusmessage As String) Handles tftp_Server.ERRSent
        Dim line1 As String
        Dim line2 As String

        line1 = "TFTP Error Packet Sent To: " & ERRPacket.RemoteIPEndPoint.Address.ToString & ":" & ERRPacket.RemoteIPEndPoint.Port.ToString
        line2 = "Error Code: " & ERRPacket.ErrorCode & " (" & CType(ERRPacket.ErrorCode, UInt16) & ") " & ControlChars.NewLine & "Error Message: " & ERRPacket.ErrorMessage
        SendLogUpdate(line1 & ControlChars.NewLine & line2 & ControlChars.NewLine & statusmessage)
    End Sub

#End Region
End Class
