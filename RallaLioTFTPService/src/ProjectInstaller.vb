Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets the install tool find this class and register the service described
''' below.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Designer.
        InitializeComponent()

    End Sub

    'Installer overrides Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TFTP_ServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.TFTP_ServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'TFTP_ServiceProcessInstaller
        '
        Me.TFTP_ServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.NetworkService
        Me.TFTP_ServiceProcessInstaller.Password = Nothing
        Me.TFTP_ServiceProcessInstaller.Username = Nothing
        '
        'TFTP_ServiceInstaller
        '
        Me.TFTP_ServiceInstaller.Description = "RallaLio Trivial File Transfer Protocol Server"
        Me.TFTP_ServiceInstaller.DisplayName = "RallaLioTFTP"
        Me.TFTP_ServiceInstaller.ServiceName = "RallaLioTFTP"
        Me.TFTP_ServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.TFTP_ServiceProcessInstaller, Me.TFTP_ServiceInstaller})

    End Sub

    ''' <summary>
    ''' Runs the service as NetworkService with no user or password. The server directory and
    ''' settings files must be reachable by that account.
    ''' </summary>
    Friend WithEvents TFTP_ServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    ''' <summary>
    ''' ServiceName here must equal the ServiceName set in RallaLioTFTP, or the installed entry will
    ''' not match the service. Starts automatically at boot.
    ''' </summary>
    Friend WithEvents TFTP_ServiceInstaller As System.ServiceProcess.ServiceInstaller

End Class
