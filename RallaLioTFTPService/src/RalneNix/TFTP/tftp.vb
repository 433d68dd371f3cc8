Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RallaLio.TFTP


Namespace RalneNix.TFTP
    ''' <summary>
    ''' Serves one file to one remote peer. The constructor starts a background thread that opens
    ''' the file and sends it in 512-byte DATA blocks numbered from 1. It moves to the next block
    ''' only after the peer acknowledges the current one. Results reach the caller only through the
    ''' three events, all raised on the session thread.
    ''' </summary>
    Public Class RRQSession
        ''' <summary>
        ''' Raised after every exit from the session loop, once the file and socket are closed;
        ''' handlers run on the session thread just before the session disposes itself.
        ''' </summary>
        Event EndSession(ByRef rrqsession As RRQSession)
        Event ErrorReceived(ByRef rrqsession As RRQSession, ByVal errpacket As ERR_Packet)
        Event ErrorSent(ByRef rrqsession As RRQSession, ByVal errpacket As ERR_Packet)
        Private tftp_LocalIPAddress As IPAddress = IPAddress.Loopback
        ''' <summary>
        ''' Port 0 makes the socket bind to a port picked by the operating system, so each session
        ''' gets its own local port.
        ''' </summary>
        Private tftp_LocalPort As UShort = 0
        ''' <summary>
        ''' Ceiling, in seconds, for the wait on one block; the wait grows by one second per resend
        ''' and the session gives up once a wait of this length has expired.
        ''' </summary>
        Private tftp_MaxTimeout As Integer = 10
        Private tftp_RemoteIPAddress As IPAddress = IPAddress.Any
        Private tftp_RemotePort As UShort = 0
        Private tftp_Thread As Thread = Nothing
        ''' <summary>
        ''' Two rows indexed by block number: row 0 is set once a block has been sent at least once,
        ''' row 1 once the peer has acknowledged it.
        ''' </summary>
        Protected tftp_ACKReceived(,) As Boolean = Nothing
        Protected tftp_FileName As String = Nothing
        ''' <summary>
        ''' Built fresh from the stored address and port on each call, so changing the returned
        ''' object does not affect the session.
        ''' </summary>
        Public ReadOnly Property RemoteIPEndPoint() As IPEndPoint
            Get
                Return New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort)
            End Get
        End Property
        ''' <summary>
        ''' The transfer starts inside the constructor, so all fields are assigned before _Init
        ''' launches the thread that reads them.
        ''' </summary>
        Public Sub New(ByVal filename As String, ByVal localipaddress As IPAddress, ByVal remoteipaddress As IPAddress, ByVal remoteport As UShort)
            tftp_FileName = filename
            tftp_LocalIPAddress = localipaddress
            tftp_RemoteIPAddress = remoteipaddress
            tftp_RemotePort = remoteport
            _Init()
        End Sub
        Private Sub _Init()
            tftp_Thread = New Thread(AddressOf _doSession)
            ' A background thread does not keep the process running on its own after the
            ' foreground threads end.
            tftp_Thread.IsBackground = True
            tftp_Thread.Start()
        End Sub
        ''' <summary>
        ''' Also called by _doSession as its last step, in which case the thread it checks is the
        ''' calling thread itself.
        ''' </summary>
        Public Sub Dispose()
            If (tftp_Thread IsNot Nothing) AndAlso (tftp_Thread.IsAlive = True) Then
                tftp_Thread.Abort()
            End If
            tftp_Thread = Nothing
            Me.Finalize()
            GC.Collect()
        End Sub
        Public ReadOnly Property FileName() As String
            Get
                Return tftp_FileName
            End Get
        End Property
        ''' <summary>
        ''' Single polling loop on the session thread. Queued datagrams are handled first. Only when
        ''' none is waiting does the loop check for completion and resend the current block if its
        ''' deadline passed. Every Exit Do falls through to the cleanup after the loop.
        ''' </summary>
        Protected Overridable Sub _doSession()
            Dim err_SessionEnded As Boolean = False
            Dim udpc As New UdpClient(New IPEndPoint(tftp_LocalIPAddress, tftp_LocalPort))
            udpc.Ttl = 32
            Dim retransmittimeout As Integer = 1
            Dim fi As New FileInfo(tftp_FileName)
            Dim fs As FileStream = fi.Open(FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Integer division plus one, so a file whose length is a multiple of 512 ends with an
            ' empty block: 1024 bytes gives 3 blocks (512, 512, 0), while 1000 bytes gives 2
            ' blocks (512, 488). The short or empty last block is what tells the peer the file has
            ' ended.
            Dim tftp_transferblocks As UShort = fi.Length \ 512 + 1
            ' Bounds are inclusive, so columns run from 0 to tftp_transferblocks and the last
            ' block number can be used directly as an index.
            ReDim tftp_ACKReceived(1, tftp_transferblocks)
            tftp_ACKReceived(0, 0) = True
            tftp_ACKReceived(1, 0) = True
            Dim transferblock As UShort = 1
            ' Starting the deadline at the current time makes the first idle pass send block 1 at
            ' once.
            Dim retransmittilltime As DateTime = DateTime.Now
            Do
                If udpc.Available() > 0 Then
                    ' Receive replaces ep with the actual sender of the datagram, and that sender
                    ' is what goes into the Packet.
                    Dim ep As New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort)
                    Dim dgram() As Byte = udpc.Receive(ep)
                    Dim pkt As New Packet(dgram, ep)
                    ' Only ACK packets keep the session running. Any other opcode ends it, and for
                    ' every case but ERR an error packet is first sent back to the datagram's
                    ' sender.
                    Select Case pkt.OpCode
                        Case PacketTypes.RRQ
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session cannot accept RRQ Packets.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.WRQ
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session cannot accept WRQ Packets.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.DATA
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session cannot accept DATA Packets.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.ACK
                            ' Shorter ACKs are ignored, since BlockNumber reads bytes 2 and 3.
                            If pkt.Datagram.Length >= 4 Then
                                Dim ackpkt As New ACK_Packet(pkt.Datagram, pkt.RemoteIPEndPoint)
                                ' ACKs for any other block, including repeats of earlier ones, are
                                ' dropped. After the last block is acknowledged, transferblock
                                ' stays on it, so the idle branch finds row 1 set for that block
                                ' and ends the loop.
                                If ackpkt.BlockNumber = transferblock Then
                                    tftp_ACKReceived(1, ackpkt.BlockNumber) = True
                                    If transferblock < tftp_transferblocks Then transferblock += 1
                                    ' Pulling the deadline back to now and the wait back to one
                                    ' second makes the next block go out on the very next idle
                                    ' pass.
                                    retransmittilltime = DateTime.Now
                                    retransmittimeout = 1
                                End If
                            End If
                        ' A peer's error is reported through the event but not answered.
                        Case PacketTypes.ERR
                            Dim errpkt As New ERR_Packet(pkt.Datagram, pkt.RemoteIPEndPoint)
                            RaiseEvent ErrorReceived(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.Invalid_OpCode
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session received unrecognized Packet Type.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case Else
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session received unrecognized Packet Type.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                    End Select
                Else
                    If err_SessionEnded = True Then Exit Do
                    ' Last block acknowledged means the whole file was delivered.
                    If tftp_ACKReceived(1, tftp_transferblocks) = True Then Exit Do
                    ' Row 0 tells a first send from a resend: a first send keeps the wait at 1,
                    ' and each resend adds a second. Traced: ten sends in all are followed by
                    ' waits of 1, 2, ..., 10 seconds. When the 10-second wait expires the session
                    ' times out, about 55 seconds after the first send.
                    If tftp_ACKReceived(1, transferblock) = False AndAlso (DateTime.Now >= retransmittilltime) Then
                        If tftp_ACKReceived(0, transferblock) = True AndAlso retransmittimeout >= tftp_MaxTimeout Then
                            Dim errpkt As New ERR_Packet(ErrorCodes.Undefined, "TFTP RRQ Session timed out.", New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort))
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            Exit Do
                        End If
                        If tftp_ACKReceived(0, transferblock) = True Then retransmittimeout += 1
                        ' The last block may be short or empty: for a 1000-byte file block 2
                        ' starts at 512 and carries 488 bytes; for a 1024-byte file block 3 starts
                        ' at 1024 and carries 0.
                        Dim trfsize As Integer = 512
                        Dim startpos As Integer = (transferblock - 1) * 512
                        If (fi.Length - startpos) < trfsize Then
                            trfsize = fi.Length - startpos
                        End If
                        ' With trfsize 0 the upper bound is -1, which yields an empty array and a
                        ' DATA packet of only the 4 header bytes.
                        Dim datacontent(trfsize - 1) As Byte
                        With fs
                            ' The block is reread from the file on every send, so a resend carries
                            ' the same bytes as the first send.
                            .Position = startpos
                            .Read(datacontent, 0, trfsize)
                        End With
                        Dim datapkt As New DATA_Packet(transferblock, datacontent, New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort))
                        udpc.Send(datapkt.Datagram, datapkt.Datagram.Length, datapkt.RemoteIPEndPoint)
                        ' Marks the block as sent so the next expiry of its deadline counts as a
                        ' resend and lengthens the wait.
                        tftp_ACKReceived(0, transferblock) = True
                        retransmittilltime = DateTime.Now.AddSeconds(retransmittimeout)
                    End If
                    ' Ten ticks is one microsecond, which Sleep truncates to zero milliseconds, so
                    ' this only gives up the rest of the time slice between polls.
                    System.Threading.Thread.Sleep(TimeSpan.FromTicks(10))
                End If
            Loop
            ' The file and socket are closed before EndSession is raised, and Dispose runs only
            ' after the handlers return.
            fs.Close()
            fs.Dispose()
            udpc.Close()
            RaiseEvent EndSession(Me)
            Me.Dispose()
        End Sub
    End Class
    ''' <summary>
    ''' Receives one file from one remote peer. The constructor starts a background thread that
    ''' creates or empties the file and sends the acknowledgement for block 0 to invite data. It
    ''' then writes each DATA block at its offset and acknowledges it, until a block shorter than
    ''' 512 bytes arrives. Results reach the caller only through the events, raised on the session
    ''' thread.
    ''' </summary>
    Public Class WRQSession
        Event EndSession(ByRef wrqsession As WRQSession)
        Event ErrorReceived(ByRef wrqsession As WRQSession, ByVal errpacket As ERR_Packet)
        Event ErrorSent(ByRef wrqsession As WRQSession, ByVal errpacket As ERR_Packet)
        Private tftp_LocalIPAddress As IPAddress = IPAddress.Loopback
        Private tftp_LocalPort As UShort = 0
        Private tftp_MaxTimeout As Integer = 10
        Private tftp_RemoteIPAddress As IPAddress = IPAddress.Any
        Private tftp_RemotePort As UShort = 0
        Private tftp_Thread As Thread = Nothing
        Protected tftp_FileName As String = Nothing
        Public ReadOnly Property RemoteIPEndPoint() As IPEndPoint
            Get
                Return New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort)
            End Get
        End Property
        Public Sub New(ByVal filename As String, ByVal localipaddress As IPAddress, ByVal remoteipaddress As IPAddress, ByVal remoteport As UShort)
            tftp_FileName = filename
            tftp_LocalIPAddress = localipaddress
            tftp_RemoteIPAddress = remoteipaddress
            tftp_RemotePort = remoteport
            _Init()
        End Sub
        Private Sub _Init()
            tftp_Thread = New Thread(AddressOf _doSession)
            tftp_Thread.IsBackground = True
            tftp_Thread.Start()
        End Sub
        Public Sub Dispose()
            If (tftp_Thread IsNot Nothing) AndAlso (tftp_Thread.IsAlive = True) Then
                tftp_Thread.Abort()
            End If
            tftp_Thread = Nothing
            Me.Finalize()
            GC.Collect()
        End Sub
        Public ReadOnly Property FileName() As String
            Get
                Return tftp_FileName
            End Get
        End Property
        Protected Overridable Sub _doSession()
            Dim err_SessionEnded As Boolean = False
            Dim udpc As New UdpClient(New IPEndPoint(tftp_LocalIPAddress, tftp_LocalPort))
            udpc.Ttl = 32
            Dim fi As New FileInfo(tftp_FileName)
            ' Creating and closing the file first leaves it empty, whether new or overwritten, so
            ' its final length is set only by the blocks written.
            Dim fs As FileStream = fi.Create()
            fs.Close()
            fs.Dispose()
            fs = Nothing
            ' Refresh updates the cached FileInfo state after the file was created.
            fi.Refresh()
            ' Reopened for writing only, while still letting others open it for reading.
            fs = fi.Open(FileMode.Open, FileAccess.Write, FileShare.Read)
            ' Block number 0 as two big-endian bytes; acknowledging block 0 is how the peer is
            ' told to start sending block 1.
            Dim tftp_lastblock() As Byte = BitConverter.GetBytes(System.Convert.ToUInt16(0))
            If BitConverter.IsLittleEndian Then Array.Reverse(tftp_lastblock)
            ' The datagram is 4 bytes, the opcode followed by the block number. ackpkt always
            ' holds the most recent acknowledgement, which the idle branch resends.
            Dim ackpkt As New ACK_Packet(PacketTypes.ACK, tftp_lastblock, New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort))
            udpc.Send(ackpkt.Datagram, ackpkt.Datagram.Length, ackpkt.RemoteIPEndPoint)
            Dim retransmittimeout As Integer = 1
            Dim retransmittilltime As DateTime = DateTime.Now.AddSeconds(retransmittimeout)
            Do
                If udpc.Available() > 0 Then
                    Dim ep As New IPEndPoint(tftp_RemoteIPAddress, tftp_RemotePort)
                    Dim dgram() As Byte = udpc.Receive(ep)
                    Dim pkt As New Packet(dgram, ep)
                    Select Case pkt.OpCode
                        Case PacketTypes.RRQ
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP WRQ Session cannot accept RRQ Packets.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.WRQ
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP WRQ Session cannot accept WRQ Packets.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.DATA
                            ' Opcode and block number must both be present before BlockNumber is
                            ' read.
                            If pkt.Datagram.Length >= 4 Then
                                Dim datapkt As New DATA_Packet(pkt.Datagram, pkt.RemoteIPEndPoint)
                                ' Block 0 is ignored. Any other block is written and acknowledged
                                ' whether or not it is the next one expected, so a repeated block
                                ' overwrites the same bytes.
                                If datapkt.BlockNumber >= 1 Then
                                    ' Offset from block number: block 3 is written at (3 - 1) *
                                    ' 512 = 1024.
                                    fs.Position = (datapkt.BlockNumber - 1) * 512
                                    fs.Write(datapkt.DataContent, 0, datapkt.DataContent.Length)
                                    ' BlockNumber is a UShort, so GetBytes yields two bytes,
                                    ' reversed to network byte order on little-endian machines.
                                    Dim ack_message() As Byte = BitConverter.GetBytes(datapkt.BlockNumber)
                                    If BitConverter.IsLittleEndian Then Array.Reverse(ack_message)
                                    Dim dataackpkt As New ACK_Packet(PacketTypes.ACK, ack_message, datapkt.RemoteIPEndPoint)
                                    udpc.Send(dataackpkt.Datagram, dataackpkt.Datagram.Length, dataackpkt.RemoteIPEndPoint)
                                    ackpkt = dataackpkt
                                    retransmittimeout = 1
                                    ' Each accepted block restarts the retransmit schedule from
                                    ' the one-second wait.
                                    retransmittilltime = DateTime.Now.AddSeconds(retransmittimeout)
                                    ' A payload shorter than 512 bytes, including an empty one, is
                                    ' the last block. Its ACK has already been sent, so the loop
                                    ' ends without waiting for more.
                                    If datapkt.DataContent.Length < 512 Then err_SessionEnded = True
                                    If err_SessionEnded = True Then Exit Do
                                End If
                            End If
                        Case PacketTypes.ACK
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session cannot accept ACK Packets.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.ERR
                            Dim errpkt As New ERR_Packet(pkt.Datagram, pkt.RemoteIPEndPoint)
                            RaiseEvent ErrorReceived(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case PacketTypes.Invalid_OpCode
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session received unrecognized Packet Type.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                        Case Else
                            Dim errpkt As New ERR_Packet(ErrorCodes.Illegal_TFTP_Operation, "TFTP RRQ Session received unrecognized Packet Type.", pkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            err_SessionEnded = True
                            Exit Do
                    End Select
                Else
                    If err_SessionEnded = True Then Exit Do
                    ' No datagram and the deadline passed, so the last ACK is resent with a wait
                    ' one second longer each time. Traced from the initial one-second wait: nine
                    ' resends raise the wait to 10 seconds. When that wait expires the session
                    ' times out, about 55 seconds after the last ACK.
                    If DateTime.Now >= retransmittilltime Then
                        If retransmittimeout >= tftp_MaxTimeout Then
                            ' The error goes to the endpoint of the last acknowledgement, which
                            ' after the first DATA block is the sender of that block.
                            Dim errpkt As New ERR_Packet(ErrorCodes.Undefined, "TFTP WRQ Session timed out.", ackpkt.RemoteIPEndPoint)
                            udpc.Send(errpkt.Datagram, errpkt.Datagram.Length, errpkt.RemoteIPEndPoint)
                            RaiseEvent ErrorSent(Me, errpkt)
                            Exit Do
                        End If
                        retransmittimeout += 1
                        udpc.Send(ackpkt.Datagram, ackpkt.Datagram.Length, ackpkt.RemoteIPEndPoint)
                        retransmittilltime = DateTime.Now.AddSeconds(retransmittimeout)
                    End If
                    System.Threading.Thread.Sleep(TimeSpan.FromTicks(10))
                End If
            Loop
            fs.Close()
            fs.Dispose()
            udpc.Close()
            RaiseEvent EndSession(Me)
            Me.Dispose()
        End Sub
    End Class
    ''' <summary>
    ''' Wraps one raw TFTP datagram and the endpoint it came from or goes to. The first two bytes
    ''' hold the opcode in big-endian order, and the subclasses read their own fields from later
    ''' offsets in the same buffer.
    ''' </summary>
    Public Class Packet
        Protected p_Data() As Byte = Nothing
        Protected p_RemoteIPEndPoint As IPEndPoint = Nothing
        Public ReadOnly Property RemoteIPEndPoint() As IPEndPoint
            Get
                Return p_RemoteIPEndPoint
            End Get
        End Property
        ''' <summary>
        ''' Decodes the first two bytes as a big-endian number. Datagrams shorter than two bytes, or
        ''' holding a value outside the numeric range from RRQ to ERR, report Invalid_OpCode; any
        ''' value inside that range is accepted.
        ''' </summary>
        Public Property OpCode() As PacketTypes
            Get
                If p_Data.Length >= 2 Then
                    Dim tmp(1) As Byte
                    tmp(0) = p_Data(0)
                    tmp(1) = p_Data(1)
                    If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                    If (BitConverter.ToUInt16(tmp, 0) >= PacketTypes.RRQ) And (BitConverter.ToUInt16(tmp, 0) <= PacketTypes.ERR) Then
                        Return CType(BitConverter.ToUInt16(tmp, 0), PacketTypes)
                    Else
                        Return PacketTypes.Invalid_OpCode
                    End If
                Else
                    Return PacketTypes.Invalid_OpCode
                End If
            End Get
            Set(ByVal value As PacketTypes)
                ' Values outside the valid range, and buffers too short to hold an opcode, are
                ' ignored without error.
                If (value >= PacketTypes.RRQ) AndAlso (value <= PacketTypes.ERR) AndAlso (p_Data.Length >= 2) Then
                    Dim tmp() As Byte = BitConverter.GetBytes(value)
                    If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                    p_Data(0) = tmp(0)
                    p_Data(1) = tmp(1)
                End If
            End Set
        End Property
        Public Property Data() As Byte()
            Get
                ' The payload is everything after the two opcode bytes; a 4-byte datagram yields a
                ' 2-byte array.
                Dim tmp(p_Data.Length - 2 - 1) As Byte
                Array.ConstrainedCopy(p_Data, 2, tmp, 0, tmp.Length)
                Return tmp
            End Get
            Set(ByVal value As Byte())
                ' When the lengths differ, the buffer is resized to two bytes plus the payload,
                ' and ReDim Preserve keeps the opcode bytes already written.
                If p_Data.Length <> value.Length Then
                    ReDim Preserve p_Data(value.Length + 2 - 1)
                End If
                Array.ConstrainedCopy(value, 0, p_Data, 2, value.Length)
            End Set
        End Property
        ''' <summary>
        ''' Returns the internal array itself, so changes the caller makes to it change the packet.
        ''' </summary>
        Public ReadOnly Property Datagram() As Byte()
            Get
                Return p_Data
            End Get
        End Property
        ''' <summary>
        ''' Keeps the caller's array as the buffer without copying it, so the array and the packet
        ''' share bytes.
        ''' </summary>
        Public Sub New(ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            p_RemoteIPEndPoint = remoteipendpoint
            p_Data = data
        End Sub
        Public Sub New(ByVal packettype As PacketTypes, ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            p_RemoteIPEndPoint = remoteipendpoint
            ' The buffer must be sized before OpCode is set, since the setter only writes when at
            ' least two bytes exist.
            ReDim p_Data(data.Length + 2 - 1)
            Me.OpCode = packettype
            Me.Data = data
        End Sub
    End Class
    Public Class RRQ_Packet : Inherits Packet
        Public ReadOnly Property FileName() As String
            Get
                ' The name runs from offset 2 to the first zero byte or the end of the datagram,
                ' one character per byte.
                Dim fname As String = ""
                For i As Integer = 2 To p_Data.Length - 1
                    If p_Data(i) = 0 Then
                        Exit For
                    Else
                        fname &= Chr(p_Data(i))
                    End If
                Next
                Return fname
            End Get
        End Property
        ''' <summary>
        ''' Reads the last zero-terminated string in the datagram, scanning backwards. The final
        ''' byte is skipped when it is zero, and the scan stops at the zero before it. Traced on a
        ''' datagram ending in "octet" and a zero, the mode collects as "octet" and maps to Binary.
        ''' Matching ignores case, and any unrecognized mode also maps to Binary.
        ''' </summary>
        Public ReadOnly Property DataMode() As DataModes
            Get
                Const netascii As String = "netascii"
                Const octet As String = "octet"
                Const mail As String = "mail"
                Dim mode As String = ""
                For i As Integer = (p_Data.Length - 1) To 0 Step -1
                    If (i < p_Data.Length - 1) AndAlso (p_Data(i) = 0) Then
                        Exit For
                    ElseIf p_Data(i) > 0 Then
                        mode = LCase(Chr(p_Data(i))) & mode
                    End If
                Next
                If mode = netascii Then
                    Return DataModes.NetAscii
                ElseIf mode = octet Then
                    Return DataModes.Binary
                ElseIf mode = mail Then
                    Return DataModes.Mail
                Else
                    Return DataModes.Binary
                End If
            End Get
        End Property
        Public Sub New(ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(data, remoteipendpoint)
        End Sub
    End Class
    ''' <summary>
    ''' Parses write requests exactly as RRQ_Packet parses read requests: the file name from offset
    ''' 2, the transfer mode from the last zero-terminated string.
    ''' </summary>
    Public Class WRQ_Packet : Inherits Packet
        Public ReadOnly Property FileName() As String
            Get
                Dim fname As String = ""
                For i As Integer = 2 To p_Data.Length - 1
                    If p_Data(i) = 0 Then
                        Exit For
                    Else
                        fname &= Chr(p_Data(i))
                    End If
                Next
                Return fname
            End Get
        End Property
        Public ReadOnly Property DataMode() As DataModes
            Get
                Const netascii As String = "netascii"
                Const octet As String = "octet"
                Const mail As String = "mail"
                Dim mode As String = ""
                For i As Integer = (p_Data.Length - 1) To 0 Step -1
                    If (i < p_Data.Length - 1) AndAlso (p_Data(i) = 0) Then
                        Exit For
                    ElseIf p_Data(i) > 0 Then
                        mode = LCase(Chr(p_Data(i))) & mode
                    End If
                Next
                If mode = netascii Then
                    Return DataModes.NetAscii
                ElseIf mode = octet Then
                    Return DataModes.Binary
                ElseIf mode = mail Then
                    Return DataModes.Mail
                Else
                    Return DataModes.Binary
                End If
            End Get
        End Property
        Public Sub New(ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(data, remoteipendpoint)
        End Sub
    End Class
    ''' <summary>
    ''' DATA layout: opcode in bytes 0-1, block number in bytes 2-3 big-endian, file bytes from
    ''' offset 4.
    ''' </summary>
    Public Class DATA_Packet : Inherits Packet
        ''' <summary>
        ''' Reads and writes bytes 2 and 3 directly, so the buffer must already hold at least four
        ''' bytes.
        ''' </summary>
        Public Property BlockNumber() As UShort
            Get
                Dim tmp(1) As Byte
                tmp(0) = p_Data(2)
                tmp(1) = p_Data(3)
                If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                Return BitConverter.ToUInt16(tmp, 0)
            End Get
            Set(ByVal value As UShort)
                Dim tmp() As Byte = BitConverter.GetBytes(value)
                If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                p_Data(2) = tmp(0)
                p_Data(3) = tmp(1)
            End Set
        End Property
        ''' <summary>
        ''' The getter returns a copy of the bytes after the 4-byte header. The setter grows the
        ''' buffer when needed but never shrinks it, so a shorter payload leaves the old bytes after
        ''' it.
        ''' </summary>
        Public Property DataContent() As Byte()
            Get
                Dim tmp(p_Data.Length - 4 - 1) As Byte
                Array.ConstrainedCopy(p_Data, 4, tmp, 0, tmp.Length)
                Return tmp
            End Get
            Set(ByVal value() As Byte)
                If p_Data.Length < (value.Length + 4) Then
                    ReDim Preserve p_Data(value.Length + 4 - 1)
                End If
                Array.ConstrainedCopy(value, 0, p_Data, 4, value.Length)
            End Set
        End Property
        Public Sub New(ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(data, remoteipendpoint)
        End Sub
        Public Sub New(ByVal packettype As PacketTypes, ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(packettype, data, remoteipendpoint)
        End Sub
        ''' <summary>
        ''' The base constructor builds opcode plus payload, then the buffer is replaced by one that
        ''' also holds the block number: a 512-byte payload gives a 516-byte datagram.
        ''' </summary>
        Public Sub New(ByVal blocknumber As UShort, ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(PacketTypes.DATA, data, remoteipendpoint)
            ReDim p_Data(data.Length + 4 - 1)
            Dim tmp_opcode() As Byte = BitConverter.GetBytes(PacketTypes.DATA)
            Dim tmp_blocknumber() As Byte = BitConverter.GetBytes(blocknumber)
            If BitConverter.IsLittleEndian Then
                Array.Reverse(tmp_opcode)
                Array.Reverse(tmp_blocknumber)
            End If
            p_Data(0) = tmp_opcode(0)
            p_Data(1) = tmp_opcode(1)
            p_Data(2) = tmp_blocknumber(0)
            p_Data(3) = tmp_blocknumber(1)
            Array.ConstrainedCopy(data, 0, p_Data, 4, data.Length)
        End Sub
    End Class
    ''' <summary>
    ''' ACK layout: opcode then a two-byte big-endian block number. The sessions build one by
    ''' passing the two block-number bytes as data.
    ''' </summary>
    Public Class ACK_Packet : Inherits Packet
        Public Property BlockNumber() As UShort
            Get
                Dim tmp(1) As Byte
                tmp(0) = p_Data(2)
                tmp(1) = p_Data(3)
                If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                Return BitConverter.ToUInt16(tmp, 0)
            End Get
            Set(ByVal value As UShort)
                Dim tmp() As Byte = BitConverter.GetBytes(value)
                If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                p_Data(2) = tmp(0)
                p_Data(3) = tmp(1)
            End Set
        End Property
        Public Sub New(ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(data, remoteipendpoint)
        End Sub
        Public Sub New(ByVal packettype As PacketTypes, ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(packettype, data, remoteipendpoint)
        End Sub
    End Class
    ''' <summary>
    ''' ERROR layout: opcode, then a two-byte big-endian error code, then the message text ended by
    ''' a zero byte.
    ''' </summary>
    Public Class ERR_Packet : Inherits Packet
        Public ReadOnly Property ErrorCode() As ErrorCodes
            Get
                Dim tmp(1) As Byte
                tmp(0) = p_Data(2)
                tmp(1) = p_Data(3)
                If BitConverter.IsLittleEndian Then Array.Reverse(tmp)
                Return CType(BitConverter.ToUInt16(tmp, 0), ErrorCodes)
            End Get
        End Property
        ''' <summary>
        ''' The message is read from offset 4 up to the first zero byte or the end of the datagram.
        ''' </summary>
        Public ReadOnly Property ErrorMessage() As String
            Get
                Dim msg As String = ""
                For i As Integer = 4 To p_Data.Length - 1
                    If p_Data(i) = 0 Then
                        Exit For
                    Else
                        msg &= Chr(p_Data(i))
                    End If
                Next
                Return msg
            End Get
        End Property
        Public Sub New(ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(data, remoteipendpoint)
        End Sub
        Public Sub New(ByVal packettype As PacketTypes, ByVal data() As Byte, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(packettype, data, remoteipendpoint)
        End Sub
        ''' <summary>
        ''' Builds an outgoing error datagram from a code and a message; the buffer from the base
        ''' constructor is replaced entirely below.
        ''' </summary>
        Public Sub New(ByVal errorcode As ErrorCodes, ByVal errormessage As String, ByVal remoteipendpoint As IPEndPoint)
            MyBase.New(New Byte() {&H0, &H5}, remoteipendpoint)
            Dim tmpOpCode() As Byte = BitConverter.GetBytes(PacketTypes.ERR)
            Dim tmpErrorCode() As Byte = BitConverter.GetBytes(errorcode)
            ' One byte per character, taken from Asc of each character.
            Dim tmpErrorMessage(errormessage.Length - 1) As Byte
            For i As Integer = 0 To errormessage.Length - 1
                tmpErrorMessage(i) = Asc(errormessage.Chars(i))
            Next
            If BitConverter.IsLittleEndian = True Then
                Array.Reverse(tmpOpCode)
                Array.Reverse(tmpErrorCode)
            End If
            ' An upper bound of 4 + n gives n + 5 bytes, and the last one stays zero as the
            ' message terminator: a 10-character message yields 15 bytes.
            ReDim p_Data(4 + tmpErrorMessage.Length)
            p_Data(0) = tmpOpCode(0)
            p_Data(1) = tmpOpCode(1)
            p_Data(2) = tmpErrorCode(0)
            p_Data(3) = tmpErrorCode(1)
            Array.ConstrainedCopy(tmpErrorMessage, 0, p_Data, 4, tmpErrorMessage.Length)
        End Sub
    End Class
End Namespace
