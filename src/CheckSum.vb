''' <summary>
''' The check byte of a packet.
''' </summary>
Public Class CheckSum
    ''' <summary>
    ''' The XOR of all bytes: over a packet whose check byte is 0 it gives that byte, and over a
    ''' whole good packet, check byte included, it gives 0.
    ''' </summary>
    Public Shared Function GetPacketCheck(packet() As Byte) As Byte
        Dim result As Byte = 0
        For Each b In packet
            result = result Xor b
        Next
        Return result
    End Function
End Class
