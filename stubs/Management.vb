' Stand-in for WMI's System.Management, which throws on Linux: a query gives one object of the class after "from",
' its values read from this machine. Win32_Processor's ProcessorId comes from /proc/cpuinfo (x86: the CPUID feature
' flags and signature; Arm: the main ID register's fields), Win32_BaseBoard's SerialNumber from the board's DMI serial
' where Linux shows one, else from /etc/machine-id.
Imports System.IO

Namespace System.Management
    Public Class ManagementObject
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(name As String, value As Object)
            values(name) = value
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return values(name)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly className As String

        Public Sub New(query As String)
            Dim words = query.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            className = words(Array.FindIndex(words, Function(w) w.Equals("from", StringComparison.OrdinalIgnoreCase)) + 1)
        End Sub

        Public Function [Get]() As ManagementObject()
            Select Case className.ToLowerInvariant()
                Case "win32_processor" : Return {New ManagementObject("ProcessorId", ProcessorId())}
                Case "win32_baseboard" : Return {New ManagementObject("SerialNumber", BoardSerial())}
                Case Else : Return {}
            End Select
        End Function

        ' x86 flag names in the order of CPUID leaf 1's EDX bits.
        Private Shared ReadOnly EdxFlags As String() = ("fpu vme de pse tsc msr pae mce cx8 apic - sep mtrr pge mca cmov pat pse36 pn clflush - dts acpi mmx fxsr sse sse2 ss ht tm ia64 pbe").Split(" "c)

        Private Shared Function ProcessorId() As String
            Dim info As New Dictionary(Of String, String)
            For Each row In File.ReadLines("/proc/cpuinfo")
                Dim colon = row.IndexOf(":"c)
                If colon < 0 Then Exit For
                info(row.Substring(0, colon).Trim()) = row.Substring(colon + 1).Trim()
            Next
            If info.ContainsKey("CPU implementer") Then
                Dim field = Function(name As String) Convert.ToInt64(info(name), 16)
                Dim midr = field("CPU implementer") << 24 Or field("CPU variant") << 20 Or
                    field("CPU architecture") << 16 Or field("CPU part") << 4 Or field("CPU revision")
                Return midr.ToString("X16")
            End If
            Dim family = CInt(info("cpu family")), model = CInt(info("model"))
            Dim signature = CInt(info("stepping")) Or (model And &HF) << 4 Or (model >> 4) << 16 Or
                Math.Min(family, &HF) << 8 Or Math.Max(family - &HF, 0) << 20
            Dim flags = info("flags").Split(" "c)
            Dim edx As UInteger = 0
            For bit = 0 To 31
                If flags.Contains(EdxFlags(bit)) Then edx = edx Or (1UI << bit)
            Next
            Return edx.ToString("X8") & signature.ToString("X8")
        End Function

        Private Shared Function BoardSerial() As String
            Try
                Dim serial = File.ReadAllText("/sys/class/dmi/id/board_serial").Trim()
                If serial <> "" Then Return serial
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
            Return File.ReadAllText("/etc/machine-id").Trim()
        End Function
    End Class
End Namespace
