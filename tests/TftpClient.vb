''' <summary>
''' The tests' TFTP client: one request from a loopback socket, then the transfer in 512-byte
''' blocks with the session's port. An error packet ends it with an IOException "ERR code".
''' </summary>
Module TftpClient
    Public Function FreePort() As Integer
        Using udpc As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(udpc.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Public Function Connect(ByVal port As Integer, ByVal opcode As Byte, ByVal filename As String) As UdpClient
        Dim udpc As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        udpc.Client.ReceiveTimeout = 3000
        Dim request() As Byte = System.Text.Encoding.ASCII.GetBytes("__" & filename & Chr(0) & "octet" & Chr(0))
        request(0) = 0
        request(1) = opcode
        udpc.Send(request, request.Length, New IPEndPoint(IPAddress.Loopback, port))
        Return udpc
    End Function

    Public Function Receive(ByVal udpc As UdpClient, ByRef ep As IPEndPoint) As Byte()
        Dim dgram() As Byte = udpc.Receive(ep)
        If dgram(1) = 5 Then Throw New IOException("ERR " & dgram(3))
        Return dgram
    End Function

    ''' <summary>
    ''' Each ACK goes out ackcopies times, as a network that duplicates packets would deliver it.
    ''' </summary>
    Public Function ReadFile(ByVal port As Integer, ByVal filename As String, Optional ByVal ackcopies As Integer = 1) As Byte()
        Dim data As New List(Of Byte)
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        Using udpc As UdpClient = Connect(port, 1, filename)
            Do
                Dim dgram() As Byte = Receive(udpc, ep)
                data.AddRange(dgram.Skip(4))
                For copy As Integer = 1 To ackcopies
                    udpc.Send(New Byte() {0, 4, dgram(2), dgram(3)}, 4, ep)
                Next
                If dgram.Length < 516 Then Return data.ToArray()
            Loop
        End Using
    End Function

    Public Sub WriteFile(ByVal port As Integer, ByVal filename As String, ByVal data() As Byte)
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        Using udpc As UdpClient = Connect(port, 2, filename)
            Receive(udpc, ep)
            For block As Integer = 1 To data.Length \ 512 + 1
                Dim dgram() As Byte = New Byte() {0, 3, block \ 256, block Mod 256}.Concat(data.Skip((block - 1) * 512).Take(512)).ToArray()
                udpc.Send(dgram, dgram.Length, ep)
                Receive(udpc, ep)
            Next
        End Using
    End Sub
End Module
