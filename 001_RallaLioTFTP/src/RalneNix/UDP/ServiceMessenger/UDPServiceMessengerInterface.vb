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
    Public Enum PacketTypes As Byte
        LogUpdate = &H0
        ConfigUpdate = &H1
        ACK = &HFE
    End Enum
End Namespace
