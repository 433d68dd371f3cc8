' Enum whose byte values select which settings file and object AppSettings loads or writes.
Imports RallaLio.TFTP.RalneNix.Activities.FileSystem
Imports RallaLio.TFTP.RalneNix.Activities.Security.Encryption
Imports System.Net.Sockets
Namespace RalneNix.VBSettings
    Public Enum SettingsType As Byte
        IOSettings = 0
        TFTPSettings = 1
    End Enum
End Namespace
