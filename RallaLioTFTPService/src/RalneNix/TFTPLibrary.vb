' Declares TFTP opcodes, transfer modes and error codes as UInt16 enums, matching the protocol's
' 16-bit fields.
Namespace RalneNix
Namespace TFTP

    Public Enum PacketTypes As UInt16
        RRQ = 1
        WRQ = 2
        DATA = 3
        ACK = 4
        ERR = 5
        ''' <summary>
        ''' The largest UInt16, kept outside the valid opcodes 1 to 5.
        ''' </summary>
        Invalid_OpCode = UInt16.MaxValue
    End Enum

    Public Enum DataModes As UInt16
        NetAscii = 0
        Binary = 1
        Mail = 2
    End Enum


    Public Enum ErrorCodes As UInt16
        Undefined = 0
        File_Not_Found = 1
        Access_Violation = 2
        Disk_Full = 3
        Illegal_TFTP_Operation = 4
        Unknown_TID = 5
        File_Already_Exists = 6
        No_Such_User = 7
    End Enum
End Namespace
End Namespace
