''' <summary>
''' Stand-in for the service's management console, which is another program and not part of this
''' project. With no argument it prints every LogUpdate that reaches MessengerPorts.Server; with
''' the argument "configupdate" it sends one ConfigUpdate to MessengerPorts.Client and prints the
''' answer.
''' </summary>
Module ServiceConsole
    Sub Main(ByVal args() As String)
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        If args.Length > 0 AndAlso args(0) = "configupdate" Then
            Dim udpc As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            udpc.Client.ReceiveTimeout = 5000
            udpc.Send(New Byte() {PacketTypes.ConfigUpdate}, 1, New IPEndPoint(IPAddress.Loopback, MessengerPorts.Client))
            Dim answer() As Byte = udpc.Receive(ep)
            Console.WriteLine(If(answer(0) = PacketTypes.ACK, "ACK received from ", "Unknown answer from ") & ep.ToString)
        Else
            Dim udpc As New UdpClient(New IPEndPoint(IPAddress.Loopback, MessengerPorts.Server))
            Console.WriteLine("Listening for log updates on " & udpc.Client.LocalEndPoint.ToString)
            Do
                Dim dgram() As Byte = udpc.Receive(ep)
                If dgram.Length > 0 AndAlso dgram(0) = PacketTypes.LogUpdate Then
                    Console.WriteLine(System.Text.Encoding.UTF8.GetString(dgram, 1, dgram.Length - 1))
                    Console.WriteLine()
                End If
            Loop
        End If
    End Sub
End Module
