' Persists two groups of program settings, IO paths and TFTP server options, as SOAP XML files in
' one storage directory. AppSettings owns one object of each group, and its constructor loads
' both. LoadSettings falls back to DefaultSettings when a file does not exist; DefaultSettings
' builds a default object, writes it and keeps it. SaveSettings rewrites a file from the object in
' memory, and Dispose saves both groups before dropping them. BaseSettings carries the directory,
' file name and type that each settings object records alongside its own fields.
Imports RallaLio.TFTP.RalneNix.Activities.FileSystem
Imports RallaLio.TFTP.RalneNix.Activities.Security.Encryption
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Soap

Namespace RalneNix.VBSettings
    <Serializable()> _
    Public Class AppSettings
        ''' <summary>
        ''' Replaced by the constructor argument before any file is touched. Every settings path is
        ''' this directory, a backslash and the file name from the default property.
        ''' </summary>
        Private as_BaseDirectory As String = "C:\RallaLio.TFTP.Settings"
        ''' <summary>
        ''' This is a default property, so an instance can be indexed by type. With the initial
        ''' directory, IOSettings resolves to
        ''' C:\RallaLio.TFTP.Settings\RallaLio.TFTP.IOSettings.xml.
        ''' </summary>
        Default Public ReadOnly Property Settings_FileName(ByVal settingstype As SettingsType) As String
            Get
                If settingstype = SettingsType.IOSettings Then
                    Return "RallaLio.TFTP.IOSettings.xml"
                ElseIf settingstype = SettingsType.TFTPSettings Then
                    Return "RallaLio.TFTP.TFTPSettings.xml"
                Else
                    ' Reached only by a byte value outside the two defined members.
                    Return "General.Settings.xml"
                End If
            End Get
        End Property
        ''' <summary>
        ''' Both stay Nothing until LoadSettings or DefaultSettings fills them, and Dispose sets
        ''' them back to Nothing.
        ''' </summary>
        Public IOSettings As _IOSettings = Nothing
        Public TFTPSettings As _TFTPSettings = Nothing

        Sub New(ByVal storagedirectory As String)
            as_BaseDirectory = storagedirectory
            ' Runs after the directory is set, so both loads use the caller's path.
            Settings_Init()
        End Sub

        Private Sub Settings_Init()
            Me.LoadSettings(SettingsType.IOSettings)
            Me.LoadSettings(SettingsType.TFTPSettings)
        End Sub

        ''' <summary>
        ''' Expects the storage directory to exist, since File.Open with FileMode.Create does not
        ''' create folders. LoadSettings creates the directory before calling here.
        ''' </summary>
        Public Sub DefaultSettings(ByVal settingstype As SettingsType)
            Dim FIL As New FileInfo(as_BaseDirectory & "\" & Settings_FileName(settingstype))
            If FIL.Exists = True Then
                FIL.Delete()
            End If
            FIL.Refresh()
            FIL = Nothing

            ' Opened before the object is built, so the file exists while the defaults are
            ' prepared. The Catch removes it if any step fails.
            Dim ss As Stream = File.Open(as_BaseDirectory & "\" & Settings_FileName(settingstype), FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sf As New SoapFormatter()

            Try
                If settingstype = SettingsType.IOSettings Then
                    IOSettings = New _IOSettings(as_BaseDirectory, Settings_FileName(settingstype), settingstype)
                    ' The Data and Log folders sit under the storage directory, e.g.
                    ' C:\RallaLio.TFTP.Settings\Data.
                    IOSettings.DataDirectory = as_BaseDirectory & "\Data"
                    IOSettings.LogDirectory = as_BaseDirectory & "\Log"
                    If Directory.Exists(IOSettings.DataDirectory) = False Then Directory.CreateDirectory(IOSettings.DataDirectory)
                    If Directory.Exists(IOSettings.LogDirectory) = False Then Directory.CreateDirectory(IOSettings.LogDirectory)

                    sf.Serialize(ss, IOSettings)
                    If Directory.Exists(IOSettings.DataDirectory) = False Then Directory.CreateDirectory(IOSettings.DataDirectory)
                    If Directory.Exists(IOSettings.LogDirectory) = False Then Directory.CreateDirectory(IOSettings.LogDirectory)
                ElseIf settingstype = SettingsType.TFTPSettings Then
                    TFTPSettings = New _TFTPSettings(as_BaseDirectory, Settings_FileName(settingstype), settingstype)
                    TFTPSettings.ServerDirectory = as_BaseDirectory & "\ServerStorage"
                    ' Takes the first address returned by resolving the local host name. If that
                    ' list were empty, the index would throw and the Catch would delete the
                    ' half-written file.
                    TFTPSettings.ServerIP = Dns.GetHostEntry(Dns.GetHostName).AddressList(0)
                    ' Standard TFTP port.
                    TFTPSettings.ServerPort = 69
                    TFTPSettings.ServerOverwrite = True
                    TFTPSettings.IPSecurity = _TFTPSettings.IPSecurity_Levels.AcceptAllBut
                    ' The allowed list starts with one entry, loopback. It is parsed, since the shared
                    ' IPAddress.Loopback cannot be serialized.
                    TFTPSettings.IPAllowed = New IPAddress() {IPAddress.Parse("127.0.0.1")}
                    ' Left Nothing, so code reading the deny list must handle a null array.
                    TFTPSettings.IPDenied = Nothing

                    sf.Serialize(ss, TFTPSettings)
                    If Directory.Exists(TFTPSettings.ServerDirectory) = False Then Directory.CreateDirectory(TFTPSettings.ServerDirectory)
                End If
            Catch
                ' Closes and deletes the partial file, then rethrows, so a failed default never
                ' leaves a truncated SOAP file for the next load. The property assigned before the
                ' failure keeps its new object.
                ss.Close()
                File.Delete(as_BaseDirectory & "\" & Settings_FileName(settingstype))
                Throw
            End Try

            ss.Close()
            ss.Dispose()
        End Sub
        ''' <summary>
        ''' Creates the storage folder and a default file when either is missing. After it returns,
        ''' the matching property holds an object read back from disk.
        ''' </summary>
        Public Sub LoadSettings(ByVal settingstype As SettingsType)
            Dim FIL As New FileInfo(as_BaseDirectory & "\" & Settings_FileName(settingstype))
            If FIL.Directory.Exists = False Then FIL.Directory.Create()
            ' DefaultSettings closes its stream before returning, which lets the read below open
            ' the same file.
            If FIL.Exists = False Then DefaultSettings(settingstype)

            Dim ss As Stream = File.Open(as_BaseDirectory & "\" & Settings_FileName(settingstype), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim sf As New SoapFormatter()

            Try
                If settingstype = SettingsType.IOSettings Then
                    ' The cast throws if the file holds a different type, e.g. a TFTP object
                    ' written under the IO file name.
                    IOSettings = CType(sf.Deserialize(ss), _IOSettings)
                    ' Recreates folders deleted since the file was written, so later users of
                    ' these paths find them.
                    If Directory.Exists(IOSettings.DataDirectory) = False Then Directory.CreateDirectory(IOSettings.DataDirectory)
                    If Directory.Exists(IOSettings.LogDirectory) = False Then Directory.CreateDirectory(IOSettings.LogDirectory)
                ElseIf settingstype = SettingsType.TFTPSettings Then
                    TFTPSettings = CType(sf.Deserialize(ss), _TFTPSettings)
                    If Directory.Exists(TFTPSettings.ServerDirectory) = False Then Directory.CreateDirectory(TFTPSettings.ServerDirectory)
                End If
            Finally
                ' Runs whether or not deserializing succeeds. A failure propagates to the caller
                ' with the property unchanged.
                ss.Close()
                ss.Dispose()
            End Try
        End Sub
        Public Sub SaveSettings(ByVal settingstype As SettingsType)
            ' FileMode.Create truncates the existing file, so the whole object is rewritten each
            ' time.
            Dim ss As Stream = File.Open(as_BaseDirectory & "\" & Settings_FileName(settingstype), FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sf As New SoapFormatter()

            If settingstype = SettingsType.IOSettings Then
                sf.Serialize(ss, IOSettings)
            ElseIf settingstype = SettingsType.TFTPSettings Then
                sf.Serialize(ss, TFTPSettings)
            End If

            ss.Close()
            ss.Dispose()
        End Sub

        ''' <summary>
        ''' Saves both groups first, so values changed in memory reach disk before the references
        ''' are cleared.
        ''' </summary>
        Public Sub Dispose()
            Me.SaveSettings(SettingsType.IOSettings)
            Me.SaveSettings(SettingsType.TFTPSettings)

            IOSettings = Nothing
            TFTPSettings = Nothing
            Finalize()
            System.GC.Collect()
        End Sub
    End Class
    <Serializable()> _
    Public Class BaseSettings
        Private bs_BaseDirectory As String = Nothing
        Private bs_FileName As String = Nothing
        Private bs_SettingsType As SettingsType = SettingsType.IOSettings
        Sub New(ByVal basedirectory As String, ByVal filename As String, ByVal settingstype As SettingsType)
            bs_BaseDirectory = basedirectory
            bs_FileName = filename
            bs_SettingsType = settingstype
        End Sub
    End Class
    <Serializable()> _
    Public Class _IOSettings : Inherits BaseSettings
        Private ios_DataDirectory As String = Nothing
        Private ios_LogDirectory As String = Nothing
        Private ios_DebugLogging As Boolean = False

        Public Property DataDirectory() As String
            Get
                Return ios_DataDirectory
            End Get
            Set(ByVal value As String)
                ios_DataDirectory = value
            End Set
        End Property
        Public Property LogDirectory() As String
            Get
                Return ios_LogDirectory
            End Get
            Set(ByVal value As String)
                ios_LogDirectory = value
            End Set
        End Property
        Public Property DebugLogging() As Boolean
            Get
                Return ios_DebugLogging
            End Get
            Set(ByVal value As Boolean)
                ios_DebugLogging = value
            End Set
        End Property
        Sub New(ByVal basedirectory As String, ByVal filename As String, ByVal settingstype As SettingsType)
            MyBase.New(basedirectory, filename, settingstype)
        End Sub
    End Class
    <Serializable()> _
    Public Class _TFTPSettings : Inherits BaseSettings
        Private ios_ServerIP As IPAddress = IPAddress.Any
        ''' <summary>
        ''' UInt16 matches the 0 to 65535 range of a port number.
        ''' </summary>
        Private ios_ServerPort As UInt16 = 69
        Private ios_ServerDirectory As String = Nothing
        Private ios_ServerOverwrite As Boolean = True
        Private ios_IPSecurity As IPSecurity_Levels = IPSecurity_Levels.AcceptAllBut
        ''' <summary>
        ''' Has no initializer, so it stays Nothing until set.
        ''' </summary>
        Private ios_IPAllowed() As IPAddress
        Private ios_IPDenied() As IPAddress
        ''' <summary>
        ''' Numbered 0 and 1. Both the field default and DefaultSettings pick AcceptAllBut.
        ''' </summary>
        Public Enum IPSecurity_Levels
            AcceptAllBut = 0
            AcceptOnlyFrom = 1
        End Enum
        Public Property ServerIP() As IPAddress
            Get
                Return ios_ServerIP
            End Get
            Set(ByVal value As IPAddress)
                ios_ServerIP = value
            End Set
        End Property
        Public Property ServerPort() As UInt16
            Get
                Return ios_ServerPort
            End Get
            Set(ByVal value As UInt16)
                ios_ServerPort = value
            End Set
        End Property
        Public Property ServerDirectory() As String
            Get
                Return ios_ServerDirectory
            End Get
            Set(ByVal value As String)
                ios_ServerDirectory = value
            End Set
        End Property
        Public Property ServerOverwrite() As Boolean
            Get
                Return ios_ServerOverwrite
            End Get
            Set(ByVal value As Boolean)
                ios_ServerOverwrite = value
            End Set
        End Property
        Public Property IPSecurity() As IPSecurity_Levels
            Get
                Return ios_IPSecurity
            End Get
            Set(ByVal value As IPSecurity_Levels)
                ios_IPSecurity = value
            End Set
        End Property
        Public Property IPAllowed() As IPAddress()
            Get
                Return ios_IPAllowed
            End Get
            Set(ByVal value As IPAddress())
                ios_IPAllowed = value
            End Set
        End Property
        Public Property IPDenied() As IPAddress()
            Get
                Return ios_IPDenied
            End Get
            Set(ByVal value As IPAddress())
                ios_IPDenied = value
            End Set
        End Property
        Sub New(ByVal basedirectory As String, ByVal filename As String, ByVal settingstype As SettingsType)
            MyBase.New(basedirectory, filename, settingstype)
        End Sub
    End Class
End Namespace
