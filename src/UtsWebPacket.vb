''' <summary>
''' Builds and validates frames of a byte protocol: a fixed 6-byte header (head byte &amp;HAA,
''' serial number, 2-byte parameter length, check byte, command) followed by the parameter bytes.
''' The three FillPacket overloads lay out the header, copy any parameters, then set the check byte
''' from CheckSum.GetPacketCheck. The two overloads without an explicit serial number share the
''' per-instance counter _packetSn and advance it. CheckPacket is the receiving side and either
''' returns True or throws.
''' </summary>
Public Class UtsWebPacket
    Implements IDataPacket

#Region "Definitions"
    ''' <summary>
    ''' Value written at offset 0 of every frame; CheckPacket rejects any frame whose first byte
    ''' differs.
    ''' </summary>
    Public Const DefaultVersionCode As Byte = &HAA
    ''' <summary>
    ''' Serial number for the next frame built by the counter-driven overloads; kept in 0..255 so it
    ''' fits the one-byte SerialNumber slot, and shared by every call on the same instance.
    ''' </summary>
    Private _packetSn As Integer = 0

    ''' <summary>
    ''' Event data holding one IP address in PublicIP.
    ''' </summary>
    Public Class PublicIpChangedEventArgs
        Inherits EventArgs

        Public Property PublicIP As Net.IPAddress

        Public Sub New(ByVal ip As Net.IPAddress)
            PublicIP = ip
        End Sub
    End Class

    ''' <summary>
    ''' Event data holding one JSON text in JsonString.
    ''' </summary>
    Public Class AddTaskEventArgs
        Inherits EventArgs

        Public Property JsonString As String

        Public Sub New(ByVal jsonString As String)
            Me.JsonString = jsonString
        End Sub
    End Class

    ''' <summary>
    ''' 协议指令定义
    ''' </summary>
    <Flags()>
    Public Enum Commands
        ''' <summary>
        ''' Each member's value is the byte written at PacketBits.Command; task commands sit in the
        ''' &amp;H1x range and file commands in &amp;H2x.
        ''' </summary>
        Heartbeat = &H1

        SetLogType = &H2                            '设置日志类型，参数值[0,1,2]
        GetLogType = &H3                            '取得日志类型，返回类型字符串

        AddServiceTask = &H11                       '添加一个保存任务的指定
        DelServiceTask = &H12                       '删除一个已经保存的任务
        GetServiceTask = &H13                       '获取一个已保存的任务参数
        SetServiceTask = &H14                       '设置一个已保存的任务参数
        StartServiceTask = &H15                     '开始一个已经存在的任务
        StopServiceTask = &H16                      '停止一个已经在运行中的任务
        RestartServiceTask = &H17                   '重新启动一个已经存在的任务

        UploadFile = &H21
        ReadFileSize = &H22                         '获取文件大小
    End Enum

    ''' <summary>
    ''' 标准数据包各字节序号定义
    ''' </summary>
    Public Enum PacketBits
        ''' <summary>
        ''' Byte offsets within a frame; the length field spans offsets 2 and 3 and parameters start
        ''' at 6, so a frame with n parameter bytes is 6 + n bytes long.
        ''' </summary>
        Head = 0                '包头
        SerialNumber = 1        '包序号
        ParamLength = 2         '参数长度2字节(排除包头2字节+命令1字节+校验字节)
        CheckValue = 4          '校验字节
        Command = 5             '命令
        Param = 6               '参数开始
    End Enum
#End Region

#Region "Proc"
    ''' <summary>
    ''' 生成一个数据包
    ''' </summary>
    ''' <param name="cmd">指令</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FillPacket(ByVal cmd As Byte) As Byte()
        '协议头($AA)+包序号(1字节)+数据长度(2字节)+校验(1字节)+命令(1字节)
        Dim result(PacketBits.Command) As Byte
        ' The upper bound Command (5) gives a 6-byte array: a header with no parameters, so both
        ' length bytes are 0.
        result(PacketBits.Head) = DefaultVersionCode
        result(PacketBits.SerialNumber) = _packetSn
        result(PacketBits.ParamLength) = 0
        result(PacketBits.ParamLength + 1) = 0
        result(PacketBits.CheckValue) = 0
        result(PacketBits.Command) = cmd

        ' Computed after every other byte is in place, with the check slot still 0; CheckPacket
        ' later accepts the frame only when GetPacketCheck over the finished frame returns 0.
        result(PacketBits.CheckValue) = CheckSum.GetPacketCheck(result)

        ' Advance the shared counter after use and wrap it, so the frame built with 255 is
        ' followed by one with 0.
        _packetSn += 1
        If _packetSn > 255 Then
            _packetSn = 0
        End If
        Return result
    End Function

    ''' <summary>
    ''' 生成一个数据包
    ''' </summary>
    ''' <param name="cmd">指令</param>
    ''' <param name="param">参数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FillPacket(ByVal cmd As Byte, ByVal param() As Byte) As Byte() Implements IDataPacket.FillPacket
        '协议头($AA)+包序号(1字节)+数据长度(2字节)+校验(1字节)+命令(1字节)+参数
        Dim result(PacketBits.Command + param.Length) As Byte
        ' The array upper bound 5 + n gives 6 + n bytes, so a 3-byte parameter yields a 9-byte
        ' frame; a Nothing param fails on param.Length before this line.
        result(PacketBits.Head) = DefaultVersionCode
        result(PacketBits.SerialNumber) = _packetSn
        ' The length is written as a two-byte Short in BitConverter's host byte order, so on a
        ' little-endian host 300 (&H012C) becomes &H2C, &H01 at offsets 2 and 3; the parameter
        ' count must fit in a Short.
        Array.Copy(BitConverter.GetBytes(CType(param.Length, Short)), 0, result, PacketBits.ParamLength, 2)
        result(PacketBits.CheckValue) = 0
        result(PacketBits.Command) = cmd
        ' Parameters follow the command from offset 6; an empty array copies nothing and yields a
        ' 6-byte frame with length 0.
        Array.Copy(param, 0, result, PacketBits.Param, param.Length)

        result(PacketBits.CheckValue) = CheckSum.GetPacketCheck(result)

        _packetSn += 1
        If _packetSn > 255 Then
            _packetSn = 0
        End If
        Return result
    End Function

    ''' <summary>
    ''' 生成一个数据包
    ''' </summary>
    ''' <param name="cmd">指令</param>
    ''' <param name="param">参数</param>
    ''' <returns></returns>
    ''' <remarks>自定义包序号</remarks>
    Public Function FillPacket(ByVal sn As Byte, ByVal cmd As Byte, ByVal param() As Byte) As Byte()
        '协议头($AA)+包序号(1字节)+数据长度(2字节)+校验(1字节)+命令(1字节)+参数
        Dim result(PacketBits.Command + param.Length) As Byte
        ' Same layout as the overload above, but the caller's serial number is written as given
        ' and _packetSn is neither read nor advanced.
        result(PacketBits.Head) = DefaultVersionCode
        result(PacketBits.SerialNumber) = sn
        Array.Copy(BitConverter.GetBytes(CType(param.Length, Short)), 0, result, PacketBits.ParamLength, 2)
        result(PacketBits.CheckValue) = 0
        result(PacketBits.Command) = cmd
        Array.Copy(param, 0, result, PacketBits.Param, param.Length)

        result(PacketBits.CheckValue) = CheckSum.GetPacketCheck(result)

        Return result
    End Function

    ''' <summary>
    ''' 检测一个数据包合法性
    ''' </summary>
    ''' <param name="packet">数据包</param>
    ''' <returns>True正常 False异常</returns>
    ''' <remarks></remarks>
    Public Function CheckPacket(ByVal packet() As Byte) As Boolean Implements IDataPacket.CheckPacket
        ' Checks run in the order head, length, check value, and the first failure throws, so
        ' False is never returned; a frame too short to hold the length field fails with an index
        ' or argument exception instead.
        If packet(PacketBits.Head) <> DefaultVersionCode Then
            Throw New Exception(String.Format("Invalid Packet Head!Src:{0} Dest:{1}", packet(PacketBits.Head), DefaultVersionCode))
        End If

        ' Parameter count implied by the frame size: an 8-byte frame must carry 2 in bytes 2 and
        ' 3.
        Dim param_length As Integer = packet.Length - (PacketBits.Param)
        If BitConverter.ToInt16(packet, PacketBits.ParamLength) <> param_length Then
            Throw New Exception(String.Format("Invalid Packet Lengnt!Src:{0} Dest:{1}", packet(PacketBits.ParamLength), param_length))
        End If

        ' The check is run over the whole frame, including its check byte, and only a result of 0
        ' passes.
        If CheckSum.GetPacketCheck(packet) <> 0 Then
            Throw New Exception(String.Format("Invalid Packet CheckValue!Src:{0}", BitConverter.ToString(packet)))
        End If

        Return True
    End Function
#End Region

End Class
