' A plain stand-in for Windows Management Instrumentation (System.Management), which only a
' Windows host has. It holds just what src/TurboTools.vb calls, and answers the two classes it
' asks for from this machine: Win32_Processor's ProcessorId from /proc/cpuinfo, Win32_BaseBoard's
' SerialNumber from /sys/class/dmi/id/board_serial, else /etc/machine-id.
Imports System.IO

Namespace Global.System.Management

    Public Class SelectQuery
        Public ReadOnly ClassName As String

        ''' <summary>
        ''' Takes the string only as a class name, whereas System.Management's SelectQuery also
        ''' accepts a whole WQL select statement here and parses it.
        ''' </summary>
        Public Sub New(className As String)
            Me.ClassName = className
        End Sub
    End Class

    Public Class ManagementObject
        Private ReadOnly properties As Dictionary(Of String, Object)

        Friend Sub New(properties As Dictionary(Of String, Object))
            Me.properties = properties
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        ' CPUID leaf 1's EDX feature bits, bit 0 first, by the names /proc/cpuinfo gives them.
        Private Shared ReadOnly EdxFlags As String() = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep",
            "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}

        Private ReadOnly query As SelectQuery

        Public Sub New(query As SelectQuery)
            Me.query = query
        End Sub

        ''' <summary>
        ''' Gives an array of exactly one object, filled only from the current machine, whereas the
        ''' real searcher returns a ManagementObjectCollection with every instance WMI holds.
        ''' </summary>
        Public Function [Get]() As ManagementObject()
            Dim properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Select Case query.ClassName.ToLowerInvariant()
                Case "win32_processor"
                    properties("ProcessorId") = ProcessorId()
                Case "win32_baseboard"
                    Dim serialFile As String = "/sys/class/dmi/id/board_serial"
                    properties("SerialNumber") = File.ReadAllText(If(File.Exists(serialFile), serialFile, "/etc/machine-id")).Trim()
                Case Else
                    ' Any other class throws NotSupportedException here, whereas real WMI reports
                    ' an unknown class with a ManagementException.
                    Throw New NotSupportedException("This WMI stand-in does not hold the class " & query.ClassName)
            End Select
            Return {New ManagementObject(properties)}
        End Function

        Private Shared Function ProcessorId() As String
            Dim info As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In File.ReadAllLines("/proc/cpuinfo")
                Dim colon As Integer = line.IndexOf(":"c)
                If colon < 0 Then Continue For
                Dim key As String = line.Substring(0, colon).Trim()
                If Not info.ContainsKey(key) Then info(key) = line.Substring(colon + 1).Trim()
            Next
            If info.ContainsKey("flags") Then
                Dim flags As String() = info("flags").Split(" "c)
                Dim features As Long = 0
                For bit As Integer = 0 To 31
                    If EdxFlags(bit) <> "" AndAlso flags.Contains(EdxFlags(bit)) Then features = features Or (1L << bit)
                Next
                Dim family As Long = CLng(info("cpu family")), model As Long = CLng(info("model"))
                Dim signature As Long = (Math.Max(family - 15, 0) << 20) Or ((model >> 4) << 16) Or (Math.Min(family, 15) << 8) Or
                    ((model And 15) << 4) Or CLng(info("stepping"))
                Return features.ToString("X8") & signature.ToString("X8")
            End If
            ' Arm: the fields of the MIDR register, implementer in its top byte.
            Dim midr As Long = (Convert.ToInt64(info("CPU implementer"), 16) << 24) Or (Convert.ToInt64(info("CPU variant"), 16) << 20) Or
                (Convert.ToInt64(info("CPU part"), 16) << 4) Or CLng(info("CPU revision"))
            Return midr.ToString("X16")
        End Function
    End Class

End Namespace
