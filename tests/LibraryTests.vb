''' <summary>
''' The class library's settings files and log writer, each in a folder of its own.
''' </summary>
Public Class LibraryTests
    Implements IDisposable
    ''' <summary>
    ''' A fresh random folder under the temp path; xUnit builds a new instance for each test, so
    ''' each test gets its own.
    ''' </summary>
    Private ReadOnly lt_Directory As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ''' <summary>
    ''' The recursive delete removes the settings files and the Log subfolder the tests leave
    ''' behind.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(lt_Directory, True)
    End Sub

    <Fact> Public Sub SettingsSurviveSaveAndDisposeAndDefaultsComeBack()
        Dim settings As New AppSettings(lt_Directory)
        Assert.Equal(69, settings.TFTPSettings.ServerPort)
        settings.TFTPSettings.ServerPort = 6969
        settings.IOSettings.DebugLogging = True
        settings.SaveSettings(SettingsType.TFTPSettings)
        settings.SaveSettings(SettingsType.IOSettings)

        Dim reloaded As New AppSettings(lt_Directory)
        Assert.Equal(6969, reloaded.TFTPSettings.ServerPort)
        Assert.True(reloaded.IOSettings.DebugLogging)
        ' DefaultSettings writes the defaults to disk, so a fresh AppSettings then reads the port
        ' back as 69.
        reloaded.DefaultSettings(SettingsType.TFTPSettings)
        Assert.Equal(69, New AppSettings(lt_Directory).TFTPSettings.ServerPort)

        reloaded.TFTPSettings.ServerOverwrite = False
        ' Dispose saves before clearing: TFTPSettings becomes Nothing, yet a new load sees
        ' ServerOverwrite False.
        reloaded.Dispose()
        Assert.Null(reloaded.TFTPSettings)
        Assert.False(New AppSettings(lt_Directory).TFTPSettings.ServerOverwrite)
    End Sub

    <Fact> Public Sub LogWriterAppendsToTheDaysFile()
        Dim writer As New Global.RallaLio.TFTP.Debugging.LogWriter(Path.Combine(lt_Directory, "Log", "service"))
        writer.Write("first entry")
        writer.Write("second entry")
        ' The day's file is named by the base path, an underscore, a dot, the date as MM-dd-yyyy,
        ' then .log.
        Dim text As String = File.ReadAllText(Path.Combine(lt_Directory, "Log", "service_" & Format(Date.Now, ".MM-dd-yyyy") & ".log"))
        Assert.Contains("first entry", text)
        Assert.Contains("second entry", text)
    End Sub
End Class
