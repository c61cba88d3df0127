''' <summary>
''' Contract for building a command packet from parameter bytes and validating a received packet.
''' </summary>
Public Interface IDataPacket
    Function FillPacket(ByVal cmd As Byte, ByVal param() As Byte) As Byte()
    Function CheckPacket(ByVal packet() As Byte) As Boolean
End Interface
