' Stand-in for WMI (System.Management), which Mono on Linux does not implement: answers the two
' classes this project asks for from this machine's own network adapters and processor.
Imports System.Net.NetworkInformation

Namespace Global.System.Management
    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component

        Private ReadOnly _className As String

        ''' <summary>
        ''' Only the class after FROM is read: every query here selects all properties.
        ''' </summary>
        Public Sub New(queryString As String)
            _className = queryString.Substring(queryString.IndexOf(" from ", StringComparison.OrdinalIgnoreCase) + 6).Trim()
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Select Case _className.ToLowerInvariant()
                Case "win32_networkadapterconfiguration"
                    Dim adapters = NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback)
                    Return New ManagementObjectCollection(adapters.Select(AddressOf AdapterConfiguration))
                Case "win32_processor"
                    Return New ManagementObjectCollection({Processor()})
                Case Else
                    Throw New NotSupportedException($"WMI class {_className}")
            End Select
        End Function

        Private Shared Function AdapterConfiguration(adapter As NetworkInterface) As ManagementObject
            Dim addresses = adapter.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address).
                OrderBy(Function(a) a.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork).Select(Function(a) a.ToString()).ToArray()
            Dim mo As New ManagementObject
            mo("IPEnabled") = adapter.OperationalStatus = OperationalStatus.Up AndAlso addresses.Length > 0
            mo("MACAddress") = String.Join(":", adapter.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
            mo("IPAddress") = addresses
            Return mo
        End Function

        ''' <summary>
        ''' ProcessorId as Windows gives it: EDX then EAX of CPUID leaf 1, rebuilt from /proc/cpuinfo's
        ''' feature flags and family, model and stepping.
        ''' </summary>
        Private Shared Function Processor() As ManagementObject
            Dim info As New Dictionary(Of String, String)
            For Each line In IO.File.ReadAllLines("/proc/cpuinfo").TakeWhile(Function(l) l.Trim() <> "")
                Dim parts = line.Split({":"c}, 2)
                If parts.Length = 2 Then info(parts(0).Trim()) = parts(1).Trim()
            Next
            Dim field = Function(name As String) If(info.ContainsKey(name), info(name), "")
            Dim flagBits = "fpu vme de pse tsc msr pae mce cx8 apic - sep mtrr pge mca cmov pat pse36 pn clflush - dts acpi mmx fxsr sse sse2 ss ht tm ia64 pbe".Split(" "c)
            Dim flags = field("flags").Split(" "c)
            Dim edx As UInteger = 0
            For bit = 0 To 31
                If flags.Contains(flagBits(bit)) Then edx = edx Or (1UI << bit)
            Next
            Dim family = CUInt(Val(field("cpu family")))
            Dim model = CUInt(Val(field("model")))
            Dim stepping = CUInt(Val(field("stepping")))
            Dim eax As UInteger = stepping Or ((model And &HFUI) << 4) Or (Math.Min(family, 15UI) << 8) Or ((model >> 4) << 16) Or ((Math.Max(family, 15UI) - 15UI) << 20)
            Dim mo As New ManagementObject
            mo("ProcessorId") = edx.ToString("X8") & eax.ToString("X8")
            Return mo
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        Friend Sub New(objects As IEnumerable(Of ManagementObject))
            MyBase.New(objects)
        End Sub

        ''' <summary>
        ''' The objects are read in full when the collection is made, so nothing is held open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Property names ignore case, as WMI's do.
    ''' </summary>
    Public Class ManagementObject
        Inherits ComponentModel.Component

        Private ReadOnly _properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(propertyName As String) As Object
            Get
                Return _properties(propertyName)
            End Get
            Friend Set(value As Object)
                _properties(propertyName) = value
            End Set
        End Property
    End Class
End Namespace
