Namespace RalneNix.TFTP
    ''' <summary>
    ''' Listens at ServerIP:ServerPort for requests and hands each accepted one to an RRQ or WRQ
    ''' session, which carries the transfer on a port of its own. Every step is reported through the
    ''' events below; the String is a short status line.
    ''' </summary>
    Public Class Server
        ''' <summary>
        ''' RRQSessionRequested, RRQSessionStarted, WRQSessionRequested, WRQSessionStarted,
        ''' ERRReceived and ERRSent are raised on the listener thread, so the next datagram waits
        ''' until their handlers return; the other events are forwarded from whatever thread the
        ''' session raises them on.
        ''' </summary>
        Event RRQSessionRequested(ByVal rrqpacket As RRQ_Packet, ByVal statusmessage As String)
        Event RRQSessionStarted(ByVal rrqsession As RRQSession, ByVal statusmessage As String)
        Event RRQErrorReceived(ByVal rrqsession As RRQSession, ByVal errpacket As ERR_Packet, ByVal statusmessage As String)
        Event RRQErrorSent(ByVal rrqsession As RRQSession, ByVal errpacket As ERR_Packet, ByVal statusmessage As String)
        Event RRQSessionFinished(ByVal rrqsession As RRQSession, ByVal statusmessage As String)
        Event WRQSessionRequested(ByVal wrqpacket As WRQ_Packet, ByVal statusmessage As String)
        Event WRQSessionStarted(ByVal wrqsession As WRQSession, ByVal statusmessage As String)
        Event WRQErrorReceived(ByVal wrqsession As WRQSession, ByVal errpacket As ERR_Packet, ByVal statusmessage As String)
        Event WRQErrorSent(ByVal wrqsession As WRQSession, ByVal errpacket As ERR_Packet, ByVal statusmessage As String)
        Event WRQSessionFinished(ByVal wrqsession As WRQSession, ByVal statusmessage As String)
        Event ERRReceived(ByVal errpacket As ERR_Packet, ByVal statusmessage As String)
        Event ERRSent(ByVal errpacket As ERR_Packet, ByVal statusmessage As String)
        Private tftp_ServerDirectory As String = Nothing
        Private tftp_ServerOverwrite As Boolean = True
        Private tftp_ServerIP As IPAddress = Nothing
        Private tftp_IPSecurity As Global.RallaLio.TFTP.RalneNix.VBSettings._TFTPSettings.IPSecurity_Levels
        Private tftp_IPAllowed() As IPAddress = Nothing
        Private tftp_IPDenied() As IPAddress = Nothing
        ''' <summary>
        ''' Cleared only by Dispose. The loop reads it after each datagram and, while the socket is
        ''' idle, after each 10 ms sleep.
        ''' </summary>
        Private tftp_Listening As Boolean = True
        Private tftp_Thread As Thread = Nothing
        Private tftp_UdpClient As UdpClient = Nothing
        Public Sub New(ByVal serverdirectory As String, ByVal serveroverwrite As Boolean, ByVal serverip As IPAddress, ByVal serverport As UShort, ByVal ipsecurity As Global.RallaLio.TFTP.RalneNix.VBSettings._TFTPSettings.IPSecurity_Levels, ByVal ipallowed() As IPAddress, ByVal ipdenied() As IPAddress)
            tftp_ServerDirectory = serverdirectory
            tftp_ServerOverwrite = serveroverwrite
            tftp_ServerIP = serverip
            tftp_IPSecurity = ipsecurity
            tftp_IPAllowed = ipallowed
            tftp_IPDenied = ipdenied
            ' The port is bound here, so an address or port already in use makes New throw before
            ' any thread is started.
            tftp_UdpClient = New UdpClient(New IPEndPoint(serverip, serverport))
            tftp_Thread = New Thread(AddressOf _doListen)
            ' A background thread does not keep the process alive if Dispose is never called.
            tftp_Thread.IsBackground = True
            tftp_Thread.Start()
        End Sub
        ''' <summary>
        ''' Returns once the listener has closed its socket, so the port can be bound again at once.
        ''' </summary>
        Public Sub Dispose()
            ' Join waits for _doListen to see the cleared flag and close the socket. Sessions
            ' already started are not reached, since the server keeps no reference to them.
            tftp_Listening = False
            tftp_Thread.Join()
        End Sub
        Private Sub _doListen()
            Do While tftp_Listening = True
                ' Polling Available keeps Receive from blocking, so the flag is checked at least
                ' every 10 ms and the loop can end without another thread closing the socket.
                If tftp_UdpClient.Available() > 0 Then
                    Dim ep As New IPEndPoint(IPAddress.Any, 0)
                    Dim dgram() As Byte = tftp_UdpClient.Receive(ep)
                    ' The datagram is parsed here only to read its opcode, then parsed again from
                    ' the same bytes as the matching packet type.
                    Dim pkt As New Packet(dgram, ep)
                    Select Case pkt.OpCode
                        Case PacketTypes.RRQ
                            _doRRQ(New RRQ_Packet(dgram, ep))
                        Case PacketTypes.WRQ
                            _doWRQ(New WRQ_Packet(dgram, ep))
                        Case PacketTypes.ERR
                            ' An ERR at the listening port gets no reply; it is only reported.
                            RaiseEvent ERRReceived(New ERR_Packet(dgram, ep), "No session was open for it.")
                        Case Else
                            ' Any other opcode, such as DATA or ACK sent to this port, is answered
                            ' with Illegal_TFTP_Operation.
                            _SendError(ErrorCodes.Illegal_TFTP_Operation, "TFTP Server accepts only RRQ and WRQ Packets.", ep)
                    End Select
                Else
                    Thread.Sleep(10)
                End If
            Loop
            ' Closed on the listener thread itself, so when the Join in Dispose returns the port
            ' is already free.
            tftp_UdpClient.Close()
        End Sub
        Private Sub _doRRQ(ByVal rrqpkt As RRQ_Packet)
            RaiseEvent RRQSessionRequested(rrqpkt, "Request received.")
            ' The client's file name is appended to the server directory as received.
            Dim filename As String = tftp_ServerDirectory & "\" & rrqpkt.FileName
            ' The address check comes before the file check, so a refused client gets
            ' Access_Violation whether or not the file exists, and RRQSessionRequested has already
            ' fired for it.
            If _IPAccepted(rrqpkt.RemoteIPEndPoint.Address) = False Then
                _SendError(ErrorCodes.Access_Violation, "Access denied.", rrqpkt.RemoteIPEndPoint)
            ElseIf File.Exists(filename) = False Then
                _SendError(ErrorCodes.File_Not_Found, "File not found.", rrqpkt.RemoteIPEndPoint)
            Else
                Dim session As New RRQSession(filename, tftp_ServerIP, rrqpkt.RemoteIPEndPoint.Address, rrqpkt.RemoteIPEndPoint.Port)
                ' Handlers are attached after the constructor returns, so anything the session
                ' raises while being built is not forwarded.
                AddHandler session.EndSession, Sub(ByRef s As RRQSession) RaiseEvent RRQSessionFinished(s, "Session ended.")
                AddHandler session.ErrorReceived, Sub(ByRef s As RRQSession, ByVal e As ERR_Packet) RaiseEvent RRQErrorReceived(s, e, "Session aborted by the client.")
                AddHandler session.ErrorSent, Sub(ByRef s As RRQSession, ByVal e As ERR_Packet) RaiseEvent RRQErrorSent(s, e, "Session aborted by the server.")
                ' Raised last, with the handlers in place; a listener may keep the session object,
                ' for example to dispose it.
                RaiseEvent RRQSessionStarted(session, "Session started.")
            End If
        End Sub
        Private Sub _doWRQ(ByVal wrqpkt As WRQ_Packet)
            RaiseEvent WRQSessionRequested(wrqpkt, "Request received.")
            Dim filename As String = tftp_ServerDirectory & "\" & wrqpkt.FileName
            If _IPAccepted(wrqpkt.RemoteIPEndPoint.Address) = False Then
                _SendError(ErrorCodes.Access_Violation, "Access denied.", wrqpkt.RemoteIPEndPoint)
            ElseIf File.Exists(filename) = True AndAlso tftp_ServerOverwrite = False Then
                _SendError(ErrorCodes.File_Already_Exists, "File already exists.", wrqpkt.RemoteIPEndPoint)
            Else
                Dim session As New WRQSession(filename, tftp_ServerIP, wrqpkt.RemoteIPEndPoint.Address, wrqpkt.RemoteIPEndPoint.Port)
                AddHandler session.EndSession, Sub(ByRef s As WRQSession) RaiseEvent WRQSessionFinished(s, "Session ended.")
                AddHandler session.ErrorReceived, Sub(ByRef s As WRQSession, ByVal e As ERR_Packet) RaiseEvent WRQErrorReceived(s, e, "Session aborted by the client.")
                AddHandler session.ErrorSent, Sub(ByRef s As WRQSession, ByVal e As ERR_Packet) RaiseEvent WRQErrorSent(s, e, "Session aborted by the server.")
                RaiseEvent WRQSessionStarted(session, "Session started.")
            End If
        End Sub
        ''' <summary>
        ''' AcceptAllBut refuses only the addresses in IPDenied, which may be Nothing; AcceptOnlyFrom
        ''' accepts only the addresses in IPAllowed.
        ''' </summary>
        Private Function _IPAccepted(ByVal remoteipaddress As IPAddress) As Boolean
            ' Any level other than AcceptOnlyFrom behaves as AcceptAllBut. IPAllowed must not be
            ' Nothing under AcceptOnlyFrom, since Array.IndexOf throws on a null array.
            If tftp_IPSecurity = Global.RallaLio.TFTP.RalneNix.VBSettings._TFTPSettings.IPSecurity_Levels.AcceptOnlyFrom Then
                Return Array.IndexOf(tftp_IPAllowed, remoteipaddress) >= 0
            End If
            Return (tftp_IPDenied Is Nothing) OrElse (Array.IndexOf(tftp_IPDenied, remoteipaddress) < 0)
        End Function
        Private Sub _SendError(ByVal errorcode As ErrorCodes, ByVal errormessage As String, ByVal remoteipendpoint As IPEndPoint)
            Dim errpkt As New ERR_Packet(errorcode, errormessage, remoteipendpoint)
            ' Sent from the listening socket, so a refusal comes from the server port rather than
            ' a session port.
            tftp_UdpClient.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
            ' Raised after the send for every refusal, including an illegal opcode, always with
            ' the same status text.
            RaiseEvent ERRSent(errpkt, "Request refused.")
        End Sub
    End Class
End Namespace
