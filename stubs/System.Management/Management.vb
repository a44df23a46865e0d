' Stand-in for System.Management (WMI), a Windows service that Mono does not implement. It
' answers the three classes the library queries from this machine: Win32_Processor.ProcessorId
' from /proc/cpuinfo, Win32_DiskDrive.Model from /sys/block and Win32_NetworkAdapter.MacAddress
' from /sys/class/net. A value the machine does not have is Nothing, as in WMI.
Imports System.IO

Namespace System.Management
    Public Class SelectQuery
        Friend ReadOnly ClassName As String

        Public Sub New(ByVal className As String)
            Me.ClassName = className
        End Sub
    End Class

    ''' <summary>One instance of a WMI class, holding the one property that is asked of it.</summary>
    Public Class ManagementBaseObject
        Private ReadOnly name As String
        Private ReadOnly value As Object

        Friend Sub New(ByVal name As String, ByVal value As Object)
            Me.name = name
            Me.value = value
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return If(propertyName = name, value, Nothing)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        ' The CPUID leaf 1 EDX feature bits by bit number, under their /proc/cpuinfo names.
        Private Shared ReadOnly EdxFlags() As String = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep", "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}
        Private ReadOnly query As SelectQuery

        Public Sub New(ByVal query As SelectQuery)
            Me.query = query
        End Sub

        Public Function [Get]() As List(Of ManagementBaseObject)
            Dim found As New List(Of ManagementBaseObject)
            Select Case query.ClassName
                Case "Win32_Processor"
                    found.Add(New ManagementBaseObject("ProcessorId", ProcessorId()))
                Case "Win32_DiskDrive"
                    For Each disk As String In Folders("/sys/block")
                        If Directory.Exists(Path.Combine(disk, "device")) Then
                            found.Add(New ManagementBaseObject("Model", ReadValue(Path.Combine(disk, "device", "model"))))
                        End If
                    Next
                Case "Win32_NetworkAdapter"
                    For Each adapter As String In Folders("/sys/class/net")
                        ' The loopback's all-zero address is no hardware address.
                        Dim mac As String = ReadValue(Path.Combine(adapter, "address"))
                        If mac = "00:00:00:00:00:00" Then mac = Nothing
                        found.Add(New ManagementBaseObject("MacAddress", mac?.ToUpperInvariant()))
                    Next
            End Select
            Return found
        End Function

        Private Shared Function Folders(ByVal parent As String) As String()
            If Not Directory.Exists(parent) Then Return New String() {}
            Dim names() As String = Directory.GetDirectories(parent)
            Array.Sort(names, StringComparer.Ordinal)
            Return names
        End Function

        Private Shared Function ReadValue(ByVal file As String) As String
            If Not IO.File.Exists(file) Then Return Nothing
            Dim text As String = IO.File.ReadAllText(file).Trim()
            Return If(text = "", Nothing, text)
        End Function

        ''' <summary>
        ''' WMI's ProcessorId: the EDX feature bits and the EAX signature of CPUID leaf 1 as 16 hex
        ''' digits, rebuilt from the first processor in /proc/cpuinfo.
        ''' </summary>
        Private Shared Function ProcessorId() As String
            If Not IO.File.Exists("/proc/cpuinfo") Then Return Nothing
            Dim info As New Dictionary(Of String, String)
            For Each line As String In IO.File.ReadLines("/proc/cpuinfo")
                If line.Trim() = "" Then Exit For
                Dim colon As Integer = line.IndexOf(":"c)
                If colon > 0 Then info(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            Next
            For Each field As String In {"cpu family", "model", "stepping", "flags"}
                If Not info.ContainsKey(field) Then Return Nothing
            Next
            Dim family As Integer = CInt(info("cpu family"))
            Dim model As Integer = CInt(info("model"))
            Dim signature As Integer = CInt(info("stepping")) Or (model And &HF) << 4 Or Math.Min(family, 15) << 8 Or (model >> 4) << 16 Or Math.Max(family - 15, 0) << 20
            Dim flags() As String = info("flags").Split(" "c)
            Dim features As Integer = 0
            For bit As Integer = 0 To 31
                If EdxFlags(bit) <> "" AndAlso Array.IndexOf(flags, EdxFlags(bit)) >= 0 Then features = features Or (1 << bit)
            Next
            Return features.ToString("X8") & signature.ToString("X8")
        End Function
    End Class
End Namespace
