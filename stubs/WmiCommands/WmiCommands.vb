' Stands in for Windows' wmic.exe and powershell.exe, run through the shims in stubs/bin: answers the
' command lines getInfo passes from the WMI stand-in (stubs/System.Management, WMI_REPOSITORY), in
' the layout Windows prints them, CRLF line ends included.
Module WmiCommands

    Private ReadOnly wmicAliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"baseboard", "Win32_BaseBoard"}, {"cpu", "Win32_Processor"}, {"os", "Win32_OperatingSystem"}}

    ''' <summary>args(0) is the program the shim stands in for; the rest is its command line.</summary>
    Sub Main(args As String())
        Dim commandLine = String.Join(" ", args.Skip(1))
        If args(0) = "powershell.exe" Then
            ' -Command "Get-CimInstance <Class> | Select-Object <A>[, <B>] | Format-List" (or Format-Table -HideTableHeaders)
            Dim m = Regex.Match(commandLine, "Get-CimInstance\s+(\w+)\s*\|\s*Select-Object\s+([\w, ]+?)\s*\|\s*Format-(List|Table)", RegexOptions.IgnoreCase)
            Dim names = m.Groups(2).Value.Split(","c).Select(Function(name) name.Trim()).ToList()
            Dim instances = Query(m.Groups(1).Value)
            If m.Groups(3).Value.Equals("List", StringComparison.OrdinalIgnoreCase) Then
                Dim width = names.Max(Function(name) name.Length)
                For Each instance In instances
                    Console.Write(vbCrLf)
                    For Each name In names
                        Console.Write(name.PadRight(width) & " : " & instance(name) & vbCrLf)
                    Next
                Next
            Else
                For Each instance In instances
                    Console.Write(vbCrLf & String.Join(" ", names.Select(Function(name) instance(name))))
                Next
            End If
            If instances.Count > 0 Then Console.Write(vbCrLf & vbCrLf)
        Else
            ' path <Class> get <A>[,<B>] [/value], or an alias (cpu, baseboard, os) in place of "path <Class>"
            Dim m = Regex.Match(commandLine, "^(?:path\s+(\w+)|(\w+))\s+get\s+(\S+)(\s+/value)?", RegexOptions.IgnoreCase)
            Dim className = If(m.Groups(1).Success, m.Groups(1).Value, wmicAliases(m.Groups(2).Value))
            Dim instances = Query(className)
            If instances.Count = 0 Then
                Console.Error.WriteLine("No Instance(s) Available.")
                Return
            End If
            ' wmic sorts the properties by name and spells them as WMI does.
            Dim names = m.Groups(3).Value.Split(","c).Select(Function(name) Spelled(name, instances)).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList()
            If m.Groups(4).Success Then
                For Each instance In instances
                    Console.Write(vbCrLf & vbCrLf)
                    For Each name In names
                        Console.Write(name & "=" & instance(name) & vbCrLf)
                    Next
                Next
                Console.Write(vbCrLf & vbCrLf)
            Else
                Dim widths = names.Select(Function(name) Math.Max(name.Length, instances.Max(Function(instance) CStr(instance(name)).Length)) + 2).ToList()
                Console.Write(String.Concat(names.Select(Function(name, i) name.PadRight(widths(i)))) & vbCrLf)
                For Each instance In instances
                    Console.Write(String.Concat(names.Select(Function(name, i) CStr(instance(name)).PadRight(widths(i)))) & vbCrLf)
                Next
                Console.Write(vbCrLf)
            End If
        End If
    End Sub

    Private Function Query(className As String) As List(Of ManagementObject)
        Using searcher As New ManagementObjectSearcher("SELECT * FROM " & className)
            Return searcher.Get().Cast(Of ManagementObject)().ToList()
        End Using
    End Function

    ''' <summary>The name as the machine file spells it, where an instance has it.</summary>
    Private Function Spelled(name As String, instances As List(Of ManagementObject)) As String
        For Each instance In instances
            For Each known In instance.Properties
                If known.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return known
            Next
        Next
        Return name
    End Function

End Module
