''' <summary>
''' Runs Sub Main as the program runs, against the stand-ins: stubs/bin first on PATH for wmic.exe and
''' powershell.exe, WMI_REPOSITORY at a machine file, and the UpdateUrl setting at an update server
''' stand-in on 127.0.0.1 that accepts the credentials in the code.
''' </summary>
Public Class MainTests

    ''' <summary>
    ''' Goes four directories up from the test binaries' folder to reach the stubs folder beside the
    ''' tests.
    ''' </summary>
    Private Shared ReadOnly stubs As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "stubs"))
    Private Shared ReadOnly sampleMachine As String = File.ReadAllText(Path.Combine(stubs, "machine.txt"))
    ''' <summary>
    ''' Expected pieces of mb_version after getInfo's cleaning, so "INC." and "(R)" already read as
    ''' "INC_" and "_R_".
    ''' </summary>
    Private Const Board = " ASUSTeK COMPUTER INC_  PRIME Z790-P"
    Private Const Cpu = "13th Gen Intel_R_ Core_TM_ i7-13700K"

    Shared Sub New()
        ' Putting stubs/bin first on PATH makes the shims answer for wmic.exe and powershell.exe;
        ' it changes the process environment once, for every test in the class.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(stubs, "bin") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Private Class Run
        Public Output As String
        ''' <summary>The server's records by id, each with its decoded fields.</summary>
        Public Records As New Dictionary(Of String, Specialized.NameValueCollection)
    End Class

    ''' <summary>
    ''' Each call gets its own machine file, records file and port. Passing Nothing points
    ''' WMI_REPOSITORY at a file that does not exist, so every WMI query throws.
    ''' </summary>
    Private Shared Function RunMain(machine As String, Optional password As String = "YOUR_PASSWORD", Optional updateUrl As String = Nothing) As Run
        Dim machineFile = Path.GetTempFileName()
        Dim recordsFile = Path.GetTempFileName()
        File.WriteAllText(machineFile, machine)
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", If(machine Is Nothing, machineFile & ".missing", machineFile))

        ' Binding port 0 lets the system choose a free port, which is released at once for the
        ' HttpListener to take.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim prefix = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        ' A thread of its own: GetResponse blocks a pool thread while it waits for the answer.
        Task.Factory.StartNew(Sub() UpdateServer.Serve(listener, "YOUR_USERNAME", password, recordsFile), TaskCreationOptions.LongRunning)
        getInfo.My.MySettings.Default("UpdateUrl") = If(updateUrl, prefix & "update_system_info.php")

        Dim result As New Run
        Dim console As New StringWriter
        Dim standardOut = System.Console.Out
        System.Console.SetOut(console)
        ' The Finally block restores the real console and closes the listener even when Main
        ' throws, so a failed run leaves no server behind.
        Try
            getInfo.Module1.Main()
        Finally
            System.Console.SetOut(standardOut)
            listener.Close()
        End Try
        result.Output = console.ToString()
        ' The server keeps one line per id, so each id appears once here, with its fields already
        ' URL-decoded.
        For Each line In File.ReadAllLines(recordsFile)
            Dim record = HttpUtility.ParseQueryString(line)
            result.Records(record("id")) = record
        Next
        File.Delete(machineFile)
        File.Delete(recordsFile)
        Return result
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences. For "abab" and "ab", the length drops by 4 when both are
    ''' removed, and 4 \ 2 gives 2.
    ''' </summary>
    Private Shared Function Count(text As String, part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    ''' <summary>The sample machine, on the given Windows build.</summary>
    Private Shared Function OnBuild(build As String) As String
        ' The sample machine is on build 22631, so that build returns it unchanged.
        Return sampleMachine.Replace("BuildNumber=22631", "BuildNumber=" & build)
    End Function

    ''' <summary>
    ''' Build 22631 takes the PowerShell path and 19045 takes the wmic path. On the wmic path, the
    ''' board's two values arrive split by a CRLF and os_version keeps a leading space.
    ''' </summary>
    <Theory>
    <InlineData("22631", "Windows 11 or newer detected", Board & " " & Cpu & " NVIDIA GeForce RTX 4070_SDI-8KPRO", "Microsoft Windows 11 Pro")>
    <InlineData("19045", "Windows 10 or older detected", " ASUSTeK COMPUTER INC_" & vbCrLf & " PRIME Z790-P " & Cpu & " NVIDIA GeForce RTX 4070_SDI-8KPRO", " Microsoft Windows 11 Pro")>
    Public Sub BuildPicksPowerShellOrWmicAndTheRecordIsPosted(build As String, detected As String, mbVersion As String, osVersion As String)
        Dim run = RunMain(OnBuild(build))

        Assert.Contains("Detected Windows Build: " & build, run.Output)
        Assert.Contains(detected, run.Output)
        Dim record = run.Records("001A2B3C4D5E")
        Assert.Equal(mbVersion, record("mb_version"))
        Assert.Equal(osVersion, record("os_version"))
    End Sub

    ''' <summary>
    ''' In the fourth case the line feed adds a second Win32_PnPEntity instance, so the case checks
    ''' which of two entities sets the tag.
    ''' </summary>
    <Theory>
    <InlineData("22631", "Blackmagic Design DeckLink Quad 2", "SDI-QUAD2")>
    <InlineData("22631", "Blackmagic Design DeckLink SDI 4K", "SDI-GEN1")>
    <InlineData("22631", "USB Root Hub", "NO SDI")>
    <InlineData("19045", "DeckLink 8K Pro" & vbLf & "Win32_PnPEntity|Description=DeckLink Quad HDMI", "SDI-QUAD2")>
    <InlineData("19045", "USB Root Hub", "NO SDI")>
    Public Sub SdiTagFollowsTheFirstDeckLinkGenerationFound(build As String, description As String, tag As String)
        Dim run = RunMain(OnBuild(build).Replace("Blackmagic Design DeckLink 8K Pro", description))

        Assert.EndsWith("NVIDIA GeForce RTX 4070_" & tag, run.Records("001A2B3C4D5E")("mb_version"))
    End Sub

    <Fact>
    Public Sub PostsOneRecordPerMacAddressWithoutSeparatorsSkippingRasAndIncompleteAdapters()
        ' The extra adapter has a MACAddress and no other property. The expected ids show that it
        ' is not posted.
        Dim run = RunMain(sampleMachine & "Win32_NetworkAdapter|MACAddress=11:22:33:44:55:66" & vbLf)

        Assert.Equal({"001A2B3C4D5E", "A4B1C2D3E4F5"}, run.Records.Keys.OrderBy(Function(id) id))
    End Sub

    <Fact>
    Public Sub FailingWmiTakesTheWmicPathAndPostsNothing()
        Dim run = RunMain(Nothing)

        Assert.Contains("Error detecting Windows version via WMI", run.Output)
        Assert.Contains("Windows 10 or older detected", run.Output)
        Assert.Empty(run.Records)
    End Sub

    <Theory>
    <InlineData("22631")>
    <InlineData("19045")>
    Public Sub EmptyGetterOutputBecomesBraces(build As String)
        ' With no video controller, the GPU query returns nothing, and getInfo writes that as
        ' "{}".
        Dim run = RunMain(OnBuild(build).Replace("Win32_VideoController|Name=NVIDIA GeForce RTX 4070", ""))

        Assert.EndsWith(Cpu & " {}_SDI-8KPRO", run.Records("001A2B3C4D5E")("mb_version"))
    End Sub

    <Theory>
    <InlineData("wrong password", Nothing)>
    <InlineData("YOUR_PASSWORD", "http://127.0.0.1:9/update_system_info.php")>
    Public Sub FailedResponseIsLoggedAndTheNextMacAddressIsStillTried(password As String, updateUrl As String)
        Dim run = RunMain(sampleMachine, password, updateUrl)

        Assert.Equal(2, Count(run.Output, "request.GetResponse() Exception"))
        Assert.Empty(run.Records)
    End Sub

    <Fact>
    Public Sub FailedRequestEndsTheUpdate()
        ' With a one-time count, this test shows that a failing WebRequest.Create stops the loop
        ' before it reaches the second MAC address.
        Dim run = RunMain(sampleMachine, updateUrl:="unknown-scheme://127.0.0.1/update_system_info.php")

        Assert.Equal(1, Count(run.Output, "WebRequest.Create Exception"))
        Assert.Empty(run.Records)
    End Sub

End Class
