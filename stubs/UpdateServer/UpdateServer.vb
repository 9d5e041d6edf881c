' Stands in for the vendor's update_system_info.php: an HttpListener on a 127.0.0.1 address that asks
' for HTTP Basic credentials and accepts only the user and password given at its start. It keeps the
' latest record per id in the records file, one record a line with its values URL-encoded, and
' answers 200 OK; wrong credentials get 401. getInfo only logs the answer.
' Start: UpdateServer <prefix, such as http://127.0.0.1:8080/> <user> <password> <records file>
Public Module UpdateServer

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Listening on " & args(0))
        Serve(listener, args(1), args(2), args(3))
    End Sub

    ''' <summary>Answers each request until the listener stops. The body is read before any answer,
    ''' so that a connection kept alive stays in step.</summary>
    Public Sub Serve(listener As HttpListener, user As String, password As String, recordsFile As String)
        Dim accepted = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(user & ":" & password))
        Do
            Dim context = listener.GetContext()
            Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
            If context.Request.Headers("Authorization") <> accepted Then
                context.Response.StatusCode = 401
                context.Response.AddHeader("WWW-Authenticate", "Basic realm=""update_system_info""")
            Else
                Dim form = HttpUtility.ParseQueryString(body)
                Dim record = String.Join("&", {"id", "mb_version", "os_version"}.Select(Function(key) key & "=" & Uri.EscapeDataString(If(form(key), ""))))
                Dim id = record.Split("&"c)(0) & "&"
                Dim records = If(File.Exists(recordsFile), File.ReadAllLines(recordsFile).ToList(), New List(Of String))
                records.RemoveAll(Function(line) line.StartsWith(id))
                records.Add(record)
                File.WriteAllLines(recordsFile, records)
            End If
            context.Response.Close()
        Loop
    End Sub

End Module
