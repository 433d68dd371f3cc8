' Appends timestamped entries to a per-day log file built from the constructor's path, whose
' folder is created at construction so each Write can open the file in append mode.
Namespace Debugging
Public Class LogWriter
    ''' <summary>
    ''' The line break and two-tab indent that Write puts before each entry's text.
    ''' </summary>
    Public Const Log_Newline As String = vbCrLf & vbTab & vbTab
    Dim lw_Directory As String
    Dim lw_File As String

    Public Sub New(ByVal log_filename As String)
        lw_Directory = System.IO.Path.GetDirectoryName(log_filename)
        lw_File = System.IO.Path.GetFileName(log_filename)
        If System.IO.Directory.Exists(lw_Directory) = False Then
            System.IO.Directory.CreateDirectory(lw_Directory)
        End If
    End Sub

    Public Sub Write(ByVal text As String)
        ' The date is formatted with a leading dot, so base name "server" becomes
        ' "server_.MM-dd-yyyy.log", and a new file starts each day.
        With My.Computer.FileSystem.OpenTextFileWriter(lw_Directory & "\" & lw_File & "_" & Format(Date.Now, ".MM-dd-yyyy") & ".log", True)
            .WriteLine("[" & Format(Date.Now, "HH:mm:ss") & "]   " & Log_Newline & text & vbCrLf & vbCrLf)
            .Close()
            .Dispose()
        End With
    End Sub
End Class
End Namespace
