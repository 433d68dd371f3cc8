''' <summary>
''' The TFTP server built as the service builds it, on loopback, with a folder of its own.
''' </summary>
Public Class ServerTests
    Implements IDisposable
    Private ReadOnly st_Directory As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly st_Port As Integer = FreePort()
    ''' <summary>
    ''' Concurrent because server events arrive on the listener and session threads while the test
    ''' thread reads.
    ''' </summary>
    Private ReadOnly st_Events As New System.Collections.Concurrent.ConcurrentQueue(Of String)
    Private st_Server As Server = Nothing

    Public Sub New()
        Directory.CreateDirectory(st_Directory)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        st_Server.Dispose()
        Directory.Delete(st_Directory, True)
    End Sub

    Private Sub StartServer(ByVal overwrite As Boolean, Optional ByVal security As _TFTPSettings.IPSecurity_Levels = _TFTPSettings.IPSecurity_Levels.AcceptAllBut, Optional ByVal allowed() As IPAddress = Nothing, Optional ByVal denied() As IPAddress = Nothing)
        ' The old server is disposed first; its Dispose returns only after the port is closed, so
        ' the new one can bind the same st_Port.
        If st_Server IsNot Nothing Then st_Server.Dispose()
        st_Server = New Server(st_Directory, overwrite, IPAddress.Loopback, st_Port, security, allowed, denied)
        AddHandler st_Server.RRQErrorReceived, Sub(s, e, m) st_Events.Enqueue("RRQErrorReceived " & e.ErrorCode)
        AddHandler st_Server.WRQErrorSent, Sub(s, e, m) st_Events.Enqueue("WRQErrorSent " & e.ErrorCode)
        AddHandler st_Server.WRQSessionFinished, Sub(s, m) st_Events.Enqueue("WRQSessionFinished " & Path.GetFileName(s.FileName))
        AddHandler st_Server.ERRReceived, Sub(e, m) st_Events.Enqueue("ERRReceived " & e.ErrorCode)
        AddHandler st_Server.ERRSent, Sub(e, m) st_Events.Enqueue("ERRSent " & e.ErrorCode)
    End Sub

    ''' <summary>
    ''' Events come from other threads and ERRSent follows the send, so the test polls for up to 3
    ''' seconds rather than checking once.
    ''' </summary>
    Private Sub AssertReported(ByVal serverevent As String)
        Assert.True(SpinWait.SpinUntil(Function() st_Events.Contains(serverevent), 3000), serverevent)
    End Sub

    Private Function PutFile(ByVal filename As String, ByVal size As Integer) As Byte()
        Dim data(size - 1) As Byte
        ' Seeding Random with the size makes the content repeatable; a size of 0 gives an empty
        ' array and an empty file.
        Call New Random(size).NextBytes(data)
        File.WriteAllBytes(Path.Combine(st_Directory, filename), data)
        Return data
    End Function

    Private Sub AssertRefused(ByVal errorcode As Integer, ByVal transfer As Action)
        ' A refused transfer must throw IOException with the message "ERR " plus the code, and the
        ' server must report ERRSent with the same code.
        Assert.Equal("ERR " & errorcode, Assert.Throws(Of IOException)(transfer).Message)
        AssertReported("ERRSent " & errorcode)
    End Sub

    <Fact> Public Sub ReadsOfEverySizeArriveWhole()
        StartServer(True)
        ' With 512-byte TFTP blocks, 0 bytes is one empty block, 700 is 512 plus 188, and 1024 is
        ' two full blocks followed by a final empty one.
        For Each size As Integer In {0, 700, 1024}
            Assert.Equal(PutFile("read" & size, size), ReadFile(st_Port, "read" & size))
        Next
        Assert.Equal(PutFile("duplicated", 3000), ReadFile(st_Port, "duplicated", 2))
    End Sub

    <Fact> Public Sub WritesLandWholeAndOverwriteFollowsTheSetting()
        StartServer(False)
        Dim data() As Byte = PutFile("source", 1300)
        WriteFile(st_Port, "written", data)
        AssertReported("WRQSessionFinished written")
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(st_Directory, "written")))
        ' The second write to an existing name is refused with 6, File_Already_Exists, since
        ' overwrite is off.
        AssertRefused(6, Sub() WriteFile(st_Port, "written", New Byte(9) {}))

        StartServer(True)
        WriteFile(st_Port, "source", New Byte(9) {})
        AssertReported("WRQSessionFinished source")
        ' Ten zero bytes replace the 1300-byte file, so an overwrite leaves none of the old bytes
        ' behind.
        Assert.Equal(New Byte(9) {}, File.ReadAllBytes(Path.Combine(st_Directory, "source")))
    End Sub

    <Fact> Public Sub RefusalsComeBackAsTFTPErrors()
        Dim data() As Byte = PutFile("file", 100)
        StartServer(True)
        ' Code 1 is a missing file. Code 2 below is an address refusal, tried first with loopback
        ' on the deny list and then with loopback absent from an allow list.
        AssertRefused(1, Sub() ReadFile(st_Port, "missing"))

        StartServer(True, _TFTPSettings.IPSecurity_Levels.AcceptAllBut, Nothing, {IPAddress.Loopback})
        AssertRefused(2, Sub() ReadFile(st_Port, "file"))
        AssertRefused(2, Sub() WriteFile(st_Port, "new", data))
        StartServer(True, _TFTPSettings.IPSecurity_Levels.AcceptOnlyFrom, {IPAddress.Parse("10.0.0.1")})
        AssertRefused(2, Sub() ReadFile(st_Port, "file"))

        StartServer(True, _TFTPSettings.IPSecurity_Levels.AcceptOnlyFrom, {IPAddress.Loopback})
        ' Loopback on the allow list lets the same read through.
        Assert.Equal(data, ReadFile(st_Port, "file"))
    End Sub

    <Fact> Public Sub ErrorsInsideATransferAreReported()
        PutFile("file", 1024)
        StartServer(True)
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        Using reader As UdpClient = Connect(st_Port, 1, "file")
            Receive(reader, ep)
            ' A TFTP ERR packet, opcode 5 with error code 3 and an empty message, sent to the
            ' session's port is reported as RRQErrorReceived.
            reader.Send(New Byte() {0, 5, 0, 3, 0}, 5, ep)
        End Using
        AssertReported("RRQErrorReceived 3")

        Using writer As UdpClient = Connect(st_Port, 2, "new")
            Receive(writer, ep)
            ' An ACK sent to a write session, which awaits DATA, is answered with error 4.
            writer.Send(New Byte() {0, 4, 0, 0}, 4, ep)
            Assert.Equal("ERR 4", Assert.Throws(Of IOException)(Sub() Receive(writer, ep)).Message)
        End Using
        AssertReported("WRQErrorSent 4")
    End Sub

    <Fact> Public Sub SessionsEndOnDisposeAndWhenTheClientFallsSilent()
        PutFile("file", 1024)
        StartServer(True)
        Dim session As RRQSession = Nothing
        AddHandler st_Server.RRQSessionStarted, Sub(s, m) session = s
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        Using reader As UdpClient = Connect(st_Port, 1, "file")
            Receive(reader, ep)
            Assert.True(SpinWait.SpinUntil(Function() session IsNot Nothing, 3000))
            ' Disposing the session from outside ends its transfer, so the client's next receive
            ' fails instead of getting data.
            session.Dispose()
            Assert.Throws(Of SocketException)(Sub() Receive(reader, ep))
        End Using

        ' Neither client answers: the reader's DATA and the writer's ACK are sent again, with a
        ' longer wait each time, until the session gives up with an error.
        For Each silent As UdpClient In {Connect(st_Port, 1, "file"), Connect(st_Port, 2, "new")}
            ' Each receive may wait up to 15 seconds, since the gaps between resends grow.
            silent.Client.ReceiveTimeout = 15000
            Assert.Equal("ERR 0", Assert.Throws(Of IOException)(Sub()
                                                                    For packet As Integer = 1 To 12
                                                                        Receive(silent, ep)
                                                                    Next
                                                                End Sub).Message)
            ' Closed here because these clients are not in a Using block.
            silent.Close()
        Next
        ' Both sessions end with error 0; only the write side's report is checked.
        AssertReported("WRQErrorSent 0")
    End Sub

    <Fact> Public Sub StrayAndMalformedPacketsAtTheServerPort()
        StartServer(True)
        Dim ep As New IPEndPoint(IPAddress.Loopback, st_Port)
        Using udpc As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            udpc.Client.ReceiveTimeout = 3000
            udpc.Send(New Byte() {0, 5, 0, 1, 0}, 5, ep)
            ' An ERR sent to the listening port is reported but gets no answer.
            AssertReported("ERRReceived 1")
            udpc.Send(New Byte() {0, 3, 0, 1}, 4, ep)
            ' DATA at the listening port is answered with error 4.
            Assert.Equal("ERR 4", Assert.Throws(Of IOException)(Sub() Receive(udpc, ep)).Message)
            udpc.Send(New Byte() {0, 1, 65}, 3, ep)
            ' A read request holding a single name byte, with no terminator or mode, is handled as
            ' a read of a missing file, so the reply is error 1.
            Assert.Equal("ERR 1", Assert.Throws(Of IOException)(Sub() Receive(udpc, ep)).Message)
        End Using
        AssertReported("ERRSent 4")
    End Sub
End Class
