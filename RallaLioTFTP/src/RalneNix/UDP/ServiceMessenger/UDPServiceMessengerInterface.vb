Imports RallaLio.TFTP.RalneNix.Activities.Bitwise
Imports RallaLio.TFTP.RalneNix.Generic.ByteBuffers
Imports System.Net.Sockets

Namespace RalneNix.UDP.ServiceMessenger
    ''' <summary>
    ''' Fixed UDP ports for status messages; the client port is the server port plus one.
    ''' </summary>
    Public Enum MessengerPorts As UShort
        Server = &H2124
        Client = &H2125
    End Enum
    ''' <summary>
    ''' The first byte of every datagram in either direction is one of these tags.
    ''' </summary>
    Public Enum PacketTypes As Byte
        LogUpdate = &H0
        ConfigUpdate = &H1
        ACK = &HFE
    End Enum
    ''' <summary>
    ''' The service's end of the link: log lines go to the console on MessengerPorts.Server, and the
    ''' console's config updates arrive on MessengerPorts.Client and are answered with an ACK.
    ''' </summary>
    Public Class Client
        Event ConfigUpdate()
        ''' <summary>
        ''' The caller's thread clears this in Dispose, and the listener thread reads it on each
        ''' pass of its loop.
        ''' </summary>
        Private smc_Listening As Boolean = False
        Private smc_Thread As Thread = Nothing
        Private smc_UdpClient As UdpClient = Nothing
        Public Sub New(ByVal listen As Boolean)
            If listen = True Then
                smc_UdpClient = New UdpClient(New IPEndPoint(IPAddress.Loopback, MessengerPorts.Client))
                smc_Listening = True
                smc_Thread = New Thread(AddressOf _doListen)
                ' As a background thread, the listener does not keep the process alive.
                smc_Thread.IsBackground = True
                smc_Thread.Start()
            End If
        End Sub
        Public Sub Send_LogUpdate(ByVal text As String)
            Dim textbytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
            ' VB array bounds are inclusive, so this holds textbytes.Length + 1 bytes: "hi" gives
            ' 3 bytes, the tag then 2 text bytes.
            Dim dgram(textbytes.Length) As Byte
            dgram(0) = PacketTypes.LogUpdate
            Array.ConstrainedCopy(textbytes, 0, dgram, 1, textbytes.Length)
            ' A fresh socket is used for each message, and no reply is awaited.
            Dim udpc As New UdpClient()
            udpc.Send(dgram, dgram.Length, New IPEndPoint(IPAddress.Loopback, MessengerPorts.Server))
            udpc.Close()
        End Sub
        Private Sub _doListen()
            Do While smc_Listening = True
                ' Polling Available instead of blocking in Receive lets the loop see the cleared
                ' flag and stop.
                If smc_UdpClient.Available() > 0 Then
                    Dim ep As New IPEndPoint(IPAddress.Any, 0)
                    Dim dgram() As Byte = smc_UdpClient.Receive(ep)
                    ' Empty datagrams and other tags are dropped. The ACK goes out before handlers
                    ' run, and they run on this thread.
                    If dgram.Length > 0 AndAlso dgram(0) = PacketTypes.ConfigUpdate Then
                        smc_UdpClient.Send(New Byte() {PacketTypes.ACK}, 1, ep)
                        RaiseEvent ConfigUpdate()
                    End If
                Else
                    Thread.Sleep(10)
                End If
            Loop
            smc_UdpClient.Close()
        End Sub
        Public Sub Dispose()
            smc_Listening = False
            ' When constructed with listen False there is no thread, and only the flag changes.
            If smc_Thread IsNot Nothing Then smc_Thread.Join()
        End Sub
    End Class
End Namespace
