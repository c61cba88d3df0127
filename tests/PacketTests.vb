Imports AUTS_SeviceControler
Imports Xunit

Public Class PacketTests
    <Fact>
    Public Sub FillPacketLaysOutHeadSerialLengthCheckCommandAndParams()
        Dim packets As New UtsWebPacket
        ' Command AddServiceTask is written as byte &H11 in the expected array below.
        Dim packet = packets.FillPacket(UtsWebPacket.Commands.AddServiceTask, {&H10, &H20, &H30})

        ' The packet is laid out as head &HAA, serial 0 (the first packet of a new instance), 3
        ' for the parameter count, a 0, then the check byte, the command and the parameters.
        ' Worked through: AA xor 03 = A9, xor 11 = B8, xor 10 = A8, xor 20 = 88, xor 30 = B8, so
        ' the check byte is &HB8.
        Assert.Equal(New Byte() {&HAA, 0, 3, 0, &HAA Xor &H3 Xor &H11 Xor &H10 Xor &H20 Xor &H30, &H11, &H10, &H20, &H30}, packet)
        Assert.True(packets.CheckPacket(packet))
    End Sub

    <Fact>
    Public Sub SerialCountsAcrossOverloadsAndWrapsFrom255To0()
        Dim packets As New UtsWebPacket
        ' These 255 calls use serials 0 through 254.
        For serial = 0 To 254
            packets.FillPacket(UtsWebPacket.Commands.Heartbeat)
        Next
        ' The 256th packet, built through the overload that takes parameters, gets 255, so both
        ' overloads count on one counter; the next packet wraps around to 0.
        Assert.Equal(255, packets.FillPacket(UtsWebPacket.Commands.Heartbeat, {})(UtsWebPacket.PacketBits.SerialNumber))
        Assert.Equal(0, packets.FillPacket(UtsWebPacket.Commands.Heartbeat)(UtsWebPacket.PacketBits.SerialNumber))
        ' A packet with an explicit serial does not move the counter, so the following packet gets
        ' 1.
        Dim ownSerial = packets.FillPacket(77, UtsWebPacket.Commands.Heartbeat, {})
        Assert.Equal(77, ownSerial(UtsWebPacket.PacketBits.SerialNumber))
        Assert.Equal(1, packets.FillPacket(UtsWebPacket.Commands.Heartbeat)(UtsWebPacket.PacketBits.SerialNumber))
    End Sub

    <Fact>
    Public Sub CheckPacketRefusesBadHeadLengthAndCheckByte()
        Dim packets As IDataPacket = New UtsWebPacket
        Dim good = packets.FillPacket(UtsWebPacket.Commands.SetLogType, {1, 2})

        Dim badHead = CType(good.Clone(), Byte())
        badHead(UtsWebPacket.PacketBits.Head) = &HAB
        Assert.Contains("Invalid Packet Head", Assert.ThrowsAny(Of Exception)(Function() packets.CheckPacket(badHead)).Message)

        ' Appending a zero leaves the XOR unchanged, so only the length check can catch this
        ' packet.
        Dim badLength = good.Concat({CByte(0)}).ToArray()
        Assert.Contains("Invalid Packet Lengnt", Assert.ThrowsAny(Of Exception)(Function() packets.CheckPacket(badLength)).Message)

        Dim badCheck = CType(good.Clone(), Byte())
        ' Param+1 is the second parameter byte; changing it from 2 to 3 leaves the XOR at 1
        ' instead of 0.
        badCheck(UtsWebPacket.PacketBits.Param + 1) = 3
        Assert.Contains("Invalid Packet CheckValue", Assert.ThrowsAny(Of Exception)(Function() packets.CheckPacket(badCheck)).Message)
    End Sub
End Class
