' Stand-in for Windows' registry editor, regedit.exe, which this machine lacks. It imports a
' .reg file in the form the library's export writes: [HKEY_CURRENT_USER\...] key lines and
' "Name"=hex:xx,xx,... binary values, into the current user's registry.
Imports Microsoft.Win32

Module Regedit
    Sub Main(ByVal args() As String)
        Const Root As String = "[HKEY_CURRENT_USER\"
        Dim key As RegistryKey = Nothing
        For Each line As String In IO.File.ReadAllLines(args(args.Length - 1))
            line = line.Trim()
            If line.StartsWith(Root) AndAlso line.EndsWith("]") Then
                key?.Close()
                key = Registry.CurrentUser.CreateSubKey(line.Substring(Root.Length, line.Length - Root.Length - 1))
            ElseIf line.StartsWith("""") AndAlso key IsNot Nothing Then
                Dim parts() As String = line.Split(New String() {"""=hex:"}, 2, StringSplitOptions.None)
                Dim data() As Byte = parts(1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(pair) Convert.ToByte(pair, 16)).ToArray()
                key.SetValue(parts(0).Substring(1), data, RegistryValueKind.Binary)
            End If
        Next
        key?.Close()
    End Sub
End Module
