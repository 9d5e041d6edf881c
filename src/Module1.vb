' Gathers hardware and OS descriptions of the local machine and posts them, once per network
' adapter address, to a configured URL as a form body. Main first sets the shared Windows-version
' flag, then calls the motherboard, CPU, graphics, capture-card and OS gatherers. Each gatherer
' dispatches on that flag to a PowerShell or a wmic variant, reads the child process's whole
' standard output, strips labels and passes the text through CleanString4Paths. The cleaned
' strings and the separator-free MAC list then go to UpdateDB, which sends one POST for each
' address.
Imports System.IO
Imports System.Net
Imports System.Management

Module Module1

    ''' <summary>
    ''' Shared by every dispatcher below; it must be set by IsWindows11OrNewer before any gatherer
    ''' runs, otherwise its default False sends every query down the wmic path.
    ''' </summary>
    Private bIsWindows11OrNewer As Boolean = False

    ''' <summary>
    ''' Runs the gatherers in a fixed order, because all of them read bIsWindows11OrNewer and that
    ''' flag is assigned only at the start.
    ''' </summary>
    Sub Main()
        System.Console.WriteLine("\\\ Get Motherboard Info : 2025/08/04  \\\")

        ' Check Windows version once at startup
        bIsWindows11OrNewer = IsWindows11OrNewer()
        ' The flag is computed once here rather than inside each gatherer, so a single WMI query
        ' decides the command source for the whole run.
        If bIsWindows11OrNewer Then
            System.Console.WriteLine("Windows 11 or newer detected - using PowerShell for system info")
        Else
            System.Console.WriteLine("Windows 10 or older detected - using WMIC for system info")
        End If

        Dim sSDI As String = ""
        Dim sMB_Info As String = ""
        GetMB_Info(sMB_Info)
        Dim sCPU_Info As String = ""
        GetCPU_Info(sCPU_Info)


        Dim sGFX_Info As String = ""
        GetGFX_Info(sGFX_Info)
        ' The capture-card tag is appended to the graphics string with an underscore, e.g. "GPU X"
        ' and "NO SDI" become "GPU X_NO SDI", so it reaches the server inside mb_version.
        GetSDI_Info(sSDI)
        sGFX_Info = sGFX_Info + "_" + sSDI

        Dim sOS_Info As String = ""
        GetOS_Info(sOS_Info)

        ' The gatherers replace blank output with "{}", so both strings are non-empty whenever
        ' those calls returned normally. Both operands are evaluated because And does not
        ' short-circuit.
        If (sMB_Info <> "" And sOS_Info <> "") Then
            ' Starts as an empty array so that, if GetMACs finds nothing and returns False without
            ' assigning it, UpdateDB loops zero times.
            Dim _MAC_Addreses() As String = {}
            Call GetMACs(_MAC_Addreses)
            Call UpdateDB(_MAC_Addreses, sMB_Info, sOS_Info, sCPU_Info, sGFX_Info)
        End If

    End Sub

    ' Check if the system is running Windows 11 or newer
    Private Function IsWindows11OrNewer() As Boolean
        ' Any WMI failure is caught and reported as not Windows 11, which selects the wmic
        ' variants.
        Try
            Dim mo As New ManagementObjectSearcher("SELECT BuildNumber FROM Win32_OperatingSystem")
            Dim results As ManagementObjectCollection = mo.Get()

            ' Returns True at the first instance whose build parses to 22000 or more, e.g. 22631
            ' gives True and 19045 falls through to False. A build string that fails to parse is
            ' skipped.
            For Each os As ManagementObject In results
                Dim buildNumber As String = os("BuildNumber").ToString()
                Dim buildInt As Integer
                If Integer.TryParse(buildNumber, buildInt) Then
                    System.Console.WriteLine("Detected Windows Build: " & buildInt)
                    ' Windows 11 starts at build 22000
                    If buildInt >= 22000 Then
                        Return True
                    End If
                End If
            Next

            ' Default to False (Windows 10 or older)
            Return False
        Catch ex As Exception
            System.Console.WriteLine("Error detecting Windows version via WMI: " & ex.Message)
            Return False
        End Try
    End Function

    'Checks for SDI
    Private Sub GetSDI_Info(ByRef sSDI As String)
        ' Chooses the PowerShell or the wmic listing of every Plug and Play device description.
        ' Both variants produce the same four tags.
        If bIsWindows11OrNewer Then
            GetSDI_Info_Win11(sSDI)
        Else
            GetSDI_Info_Legacy(sSDI)
        End If
    End Sub

    ' Windows 11+ version using PowerShell
    Private Sub GetSDI_Info_Win11(ByRef sSDI As String)
        Dim objProcess = New Process()
        ' Format-List writes one "Description : ..." line per device, so the search below scans
        ' every device in a single string.
        Dim objStartInfo = New ProcessStartInfo("powershell.exe", "-Command ""Get-CimInstance Win32_PnPEntity | Select-Object Description | Format-List""")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objStartInfo.CreateNoWindow = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        ' ReadToEnd blocks until the child closes its output stream, which lets the process be
        ' disposed right after without waiting on it explicitly. Only standard output is
        ' redirected.
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        ' Upper-casing makes the substring tests below case-insensitive against the upper-case
        ' literals.
        dataget = dataget.Trim()
        dataget = dataget.ToUpper()

        ' The first matching branch wins, so a machine with several matching cards is tagged by
        ' the earliest test in this order. If nothing matches, the result is "NO SDI".
        If dataget.Contains("DECKLINK QUAD") Then
            System.Console.WriteLine("GEN 2 Decklink Found.")
            sSDI = "SDI-QUAD2"
        ElseIf dataget.Contains("DECKLINK SDI") Then
            System.Console.WriteLine("GEN 1 Decklink Found.")
            sSDI = "SDI-GEN1"
        ElseIf dataget.Contains("DECKLINK 8K") Then
            System.Console.WriteLine("GEN 3 Decklink Found.")
            sSDI = "SDI-8KPRO"
        Else
            System.Console.WriteLine("Decklink NOT Found.")
            sSDI = "NO SDI"
        End If
    End Sub

    ' Legacy version using WMIC for Windows 10 and earlier
    Private Sub GetSDI_Info_Legacy(ByRef sSDI As String)
        Dim objProcess = New Process()
        ' wmic needs no header removal here, because the header word is not among the search
        ' strings.
        Dim objStartInfo = New ProcessStartInfo("wmic.exe", "Path Win32_PnPEntity Get Description")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        dataget = dataget.ToUpper()

        If dataget.Contains("DECKLINK QUAD") Then
            System.Console.WriteLine("GEN 2 Decklink Found.")
            sSDI = "SDI-QUAD2"
        ElseIf dataget.Contains("DECKLINK SDI") Then
            System.Console.WriteLine("GEN 1 Decklink Found.")
            sSDI = "SDI-GEN1"
        ElseIf dataget.Contains("DECKLINK 8K") Then
            System.Console.WriteLine("GEN 3 Decklink Found.")
            sSDI = "SDI-8KPRO"
        Else
            System.Console.WriteLine("Decklink NOT Found.")
            sSDI = "NO SDI"
        End If
    End Sub

    ' gets the GFX_INFO()
    Private Sub GetGFX_Info(ByRef sGFX As String)
        ' Dispatches like GetSDI_Info. The result is a display name list, or "{}" when nothing
        ' printable remains.
        If bIsWindows11OrNewer Then
            GetGFX_Info_Win11(sGFX)
        Else
            GetGFX_Info_Legacy(sGFX)
        End If
    End Sub

    ' Windows 11+ version using PowerShell
    Private Sub GetGFX_Info_Win11(ByRef sGFX As String)
        Dim objProcess = New Process()
        ' -HideTableHeaders leaves only the name values, one line per video controller, so no
        ' header text has to be removed.
        Dim objStartInfo = New ProcessStartInfo("powershell.exe", "-Command ""Get-CimInstance Win32_VideoController | Select-Object Name | Format-Table -HideTableHeaders""")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objStartInfo.CreateNoWindow = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()

        ' Cleaning keeps letters, digits, spaces and line breaks. Several adapters therefore stay
        ' separated by line breaks inside one string.
        dataget = CleanString4Paths(dataget)

        ' Falls back to "{}" so that callers always receive a non-empty value.
        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sGFX = dataget
    End Sub

    ' Legacy version using WMIC for Windows 10 and earlier
    Private Sub GetGFX_Info_Legacy(ByRef sGFX As String)
        Dim objProcess = New Process()
        Dim objStartInfo = New ProcessStartInfo("wmic.exe", "path win32_VideoController get name")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        ' Removes the "Name" column header that wmic prints. Every other occurrence of that word
        ' in the output is replaced as well.
        dataget = dataget.Replace("Name", " ")
        dataget = dataget.Trim()

        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sGFX = dataget
    End Sub

    ' gets the CPU_INFO()
    Private Sub GetCPU_Info(ByRef sCPU As String)
        ' Same dispatch and fallback rules as the graphics gatherer, applied to Win32_Processor
        ' names.
        If bIsWindows11OrNewer Then
            GetCPU_Info_Win11(sCPU)
        Else
            GetCPU_Info_Legacy(sCPU)
        End If
    End Sub

    ' Windows 11+ version using PowerShell
    Private Sub GetCPU_Info_Win11(ByRef sCPU As String)
        Dim objProcess = New Process()
        ' With hidden headers, each processor's name is printed on its own line. Multi-socket
        ' machines therefore yield several lines.
        Dim objStartInfo = New ProcessStartInfo("powershell.exe", "-Command ""Get-CimInstance Win32_Processor | Select-Object Name | Format-Table -HideTableHeaders""")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objStartInfo.CreateNoWindow = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()

        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sCPU = dataget
    End Sub

    ' Legacy version using WMIC for Windows 10 and earlier
    Private Sub GetCPU_Info_Legacy(ByRef sCPU As String)
        Dim objProcess = New Process()
        ' wmic prints a "Name" header line followed by one line per processor.
        Dim objStartInfo = New ProcessStartInfo("wmic.exe", "cpu get name")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        ' The surrounding Trim calls remove the blank space left at the edges once the header word
        ' is replaced.
        dataget = dataget.Replace("Name", " ")
        dataget = dataget.Trim()

        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sCPU = dataget
    End Sub

    ' Motherboard Info
    Private Sub GetMB_Info(ByRef sMB As String)
        ' Produces the manufacturer and product of the base board. Main skips the upload when this
        ' string is empty.
        If bIsWindows11OrNewer Then
            GetMB_Info_Win11(sMB)
        Else
            GetMB_Info_Legacy(sMB)
        End If
    End Sub

    ' Windows 11+ version using PowerShell
    Private Sub GetMB_Info_Win11(ByRef sMB As String)
        Dim objProcess = New Process()
        ' Format-List pads each label to the length of "Manufacturer", which is why the Product
        ' label below is matched with exactly five spaces before its colon.
        Dim objStartInfo = New ProcessStartInfo("powershell.exe", "-Command ""Get-CimInstance Win32_BaseBoard | Select-Object Manufacturer, Product | Format-List""")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objStartInfo.CreateNoWindow = True ' Hide the PowerShell window
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        ' Worked example: "Manufacturer : Acme\r\nProduct      : X1" becomes " Acme\r\n X1" after
        ' both label replacements, and " Acme  X1" after the line-break replacement below.
        dataget = dataget.Replace("Manufacturer : ", " ")
        dataget = dataget.Replace("Product      : ", " ")
        ' Joins the two values on one line. The wmic variant keeps its line breaks instead.
        dataget = dataget.Replace(vbCrLf, " ")

        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sMB = dataget
    End Sub

    ' Legacy version using WMIC for Windows 10 and earlier
    Private Sub GetMB_Info_Legacy(ByRef sMB As String)
        Dim objProcess = New Process()
        ' /value prints "Manufacturer=..." and "Product=..." lines. The labels are replaced with
        ' spaces, but the line breaks between the values remain.
        Dim objStartInfo = New ProcessStartInfo("wmic.exe", "baseboard get Product,Manufacturer /value")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        ' The label text is removed before cleaning, because CleanString4Paths would otherwise
        ' turn the "=" into "_" and leave the label in the result.
        dataget = dataget.Replace("Manufacturer=", " ")
        dataget = dataget.Replace("Product=", " ")

        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sMB = dataget
    End Sub

    ' Gets the OS INFO
    Private Sub GetOS_Info(ByRef sOS As String)
        If bIsWindows11OrNewer Then
            GetOS_Info_Win11(sOS)
        Else
            GetOS_Info_Legacy(sOS)
        End If
    End Sub

    ' Windows 11+ version using PowerShell
    Private Sub GetOS_Info_Win11(ByRef sOS As String)
        Dim objProcess = New Process()
        ' With the header hidden, only the caption line remains, so no label removal is needed.
        Dim objStartInfo = New ProcessStartInfo("powershell.exe", "-Command ""Get-CimInstance Win32_OperatingSystem | Select-Object Caption | Format-Table -HideTableHeaders""")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objStartInfo.CreateNoWindow = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sOS = dataget
    End Sub

    ' Legacy version using WMIC for Windows 10 and earlier
    Private Sub GetOS_Info_Legacy(ByRef sOS As String)
        Dim objProcess = New Process()
        ' /value output has the form "Caption=...". The label is replaced below, which leaves a
        ' leading space in the result.
        Dim objStartInfo = New ProcessStartInfo("wmic.exe", "os get caption /value")
        objStartInfo.UseShellExecute = False
        objStartInfo.RedirectStandardOutput = True
        objProcess.StartInfo = objStartInfo
        objProcess.Start()

        Dim dataget As String
        Using sOutput = objProcess.StandardOutput
            dataget = sOutput.ReadToEnd()
        End Using
        objProcess.Dispose()

        System.Console.WriteLine(dataget)
        dataget = dataget.Trim()
        ' This must run before cleaning, which would change "=" to "_" and keep the label.
        dataget = dataget.Replace("Caption=", " ")
        dataget = CleanString4Paths(dataget)

        If (dataget.Trim() = "") Then
            dataget = "{}"
        End If

        sOS = dataget
    End Sub

    'Use WMI Queries to get MAC Address(es)
    Private Function GetMACs(ByRef returnMACs() As String) As Boolean

        ' Counts the addresses accepted so far. It is both the next free index and the size the
        ' array grows to.
        Dim onMACaddresses As Integer = 0
        Dim nCounter As Integer = 0


        Dim oWMIsearcher As New ManagementObjectSearcher()
        Dim loWMIobjects As ManagementObjectCollection = Nothing
        Dim oWMIobject As New ManagementObject

        Dim bErrorOccured As Boolean = False

        Dim sTemp As String

        'get the WMI query
        Try
            ' If listing the adapters fails, the function returns False and leaves the caller's
            ' array untouched.
            oWMIsearcher = New ManagementObjectSearcher("Select * From Win32_NetworkAdapter")
            loWMIobjects = oWMIsearcher.Get()
        Catch ex As Exception
            System.Console.WriteLine("Error listing network adapters via WMI: " & ex.Message)
            Return False
        End Try


        If (bErrorOccured = True) Then
            'error occured
        Else
            Dim MACaddresses() As String = Nothing

            For Each oWMIobject In loWMIobjects
                ' Adapters without a MAC address or without a description are skipped, which also
                ' keeps ToString below from running on a missing value.
                If (Not (oWMIobject("MACAddress") Is Nothing) AndAlso (Not oWMIobject("Description") Is Nothing)) Then

                    Dim sDescription As String = oWMIobject("Description").ToString
                    ' The test is a substring match on the upper-cased description, so any
                    ' description containing those three letters is excluded.
                    If (sDescription.Trim.ToUpper.Contains("RAS") = False) Then
                        'skip the Remote Access Service interface

                        ReDim Preserve MACaddresses(0 To onMACaddresses)
                        ' The array grows by one slot before each assignment. The count rises only
                        ' after a successful write, so a failed conversion leaves the slot to be
                        ' overwritten by the next adapter.
                        Try
                            MACaddresses(onMACaddresses) = oWMIobject("MACAddress").ToString()
                            onMACaddresses += 1
                        Catch ex As Exception

                        End Try

                    End If

                End If
            Next

            'cleanup
            oWMIsearcher.Dispose()
            oWMIsearcher = Nothing
            oWMIobject.Dispose()
            oWMIobject = Nothing

            sTemp = ""

            ' MACaddresses stays Nothing when no adapter qualified. In that case the function
            ' reports False and the caller keeps its empty array.
            If Not (MACaddresses Is Nothing) Then

                'remove the separators from each address
                For nCounter = 0 To MACaddresses.Length - 1
                    If (MACaddresses(nCounter) IsNot Nothing) Then
                        ' Strips colon, dash and dot separators, e.g. "00:1A:2B:3C:4D:5E" becomes
                        ' "001A2B3C4D5E". UpdateDB later trims and upper-cases it.
                        sTemp = MACaddresses(nCounter).Replace(":", "")
                        sTemp = sTemp.Replace("-", "")
                        sTemp = sTemp.Replace(".", "")
                        MACaddresses(nCounter) = sTemp
                    End If
                Next
                nCounter = Nothing
                sTemp = Nothing

                returnMACs = MACaddresses
                Return True
            Else
                Return False
            End If

        End If


    End Function

    ''' <summary>
    ''' Sends one POST for each non-empty address. A failure to create the request or to open its
    ''' stream leaves the whole method, so later addresses are not sent. A failure on the response
    ''' is only logged, and the loop moves on.
    ''' </summary>
    Sub UpdateDB(ByRef _MAC_Addreses() As String, _
                 ByVal sMB_Info As String, _
                 ByVal sOS_Info As String, _
                 ByVal sCPU_Info As String, _
                 ByVal sGFX_Info As String)

        Dim bError As Boolean

        If _MAC_Addreses Is Nothing Then
            ' nothing to change or update
        Else
            Dim ID As String

            For Each ID In _MAC_Addreses

                If String.IsNullOrEmpty(ID) Then
                    ' do nothing
                Else

                    Dim sTargeturl As String
                    ' The target is read from application settings on every iteration.
                    sTargeturl = My.Settings.UpdateUrl

                    ' allow TLS 1.2 in addition to the protocols enabled by default
                    ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

                    Dim request As WebRequest = Nothing
                    bError = False


                    Try
                        ' WebRequest.Create throws for a malformed or unsupported URL. That case
                        ' ends the whole update.
                        request = WebRequest.Create(sTargeturl)
                    Catch ex As Exception
                        If (ex.Message IsNot Nothing) Then
                            System.Console.WriteLine("WebRequest.Create Exception")
                        End If

                        bError = True
                    End Try

                    If (bError = True) Then Exit Sub
                    If (request Is Nothing) Then Exit Sub

                    ' The authentication is preauthenticated
                    request.PreAuthenticate = True

                    ' neat way to use credentials
                    Dim myCredentials As New NetworkCredential("YOUR_USERNAME", "YOUR_PASSWORD")

                    ' With PreAuthenticate set, the credentials can be sent with the request
                    ' instead of only after a challenge.
                    request.Credentials = myCredentials

                    ' Set the Method property of the request to POST.
                    request.Method = "POST"

                    ' Body example: "id=001A2B3C4D5E&mb_version= Acme  X1 CPU GPU_NO
                    ' SDI&os_version=...". The values come from CleanString4Paths, which turns "&"
                    ' and "=" into "_", so they cannot add form fields. They are not URL-encoded,
                    ' so spaces are sent as is.
                    Dim ValueToUpdate As String

                    'create the string
                    ValueToUpdate = _
                              "id=" & ID.Trim.ToUpper() _
                            & "&mb_version=" & sMB_Info & " " & sCPU_Info & " " & sGFX_Info _
                            & "&os_version=" & sOS_Info

                    'make this one long string into an array of bytes
                    Dim dataArray As Byte() = System.Text.Encoding.UTF8.GetBytes(ValueToUpdate)

                    ' Set the ContentType property of the WebRequest.
                    request.ContentType = "application/x-www-form-urlencoded"

                    ' Set the ContentLength of the WebRequest.
                    request.ContentLength = dataArray.Length

                    ' Get the request stream.
                    Dim dataStream As Stream = Nothing
                    ' Opening the request stream is where the connection is made. A failure here
                    ' also ends the whole method.
                    Try
                        dataStream = request.GetRequestStream()
                    Catch ex As Exception
                        System.Console.WriteLine("request.GetRequestStream Exception")
                        request = Nothing
                        ValueToUpdate = Nothing
                        dataArray = Nothing
                        bError = True
                    End Try

                    ' Either check ends the method, so the remaining addresses are not posted.
                    If (bError = True) Then
                        Exit Sub
                    End If
                    If (dataStream Is Nothing) Then
                        Exit Sub
                    End If

                    ' Write the data to the request stream.
                    dataStream.Write(dataArray, 0, dataArray.Length)

                    ' Close the Stream object.
                    dataStream.Close()

                    ' Get the response.
                    Dim dataresponse As WebResponse = Nothing

                    ' The server's status text is printed, and the body is read only to release
                    ' the connection; it is not examined.
                    Try
                        dataresponse = request.GetResponse()

                        ' Display the status.
                        System.Console.WriteLine(CType(dataresponse, HttpWebResponse).StatusDescription)

                        ' Get the stream containing content returned by the server.
                        dataStream = dataresponse.GetResponseStream()

                        ' Open the stream using a StreamReader for easy access.
                        Dim sReader As StreamReader = New StreamReader(dataStream)

                        ' Read the content.
                        Dim responseFromServer As String = sReader.ReadToEnd()

                        'cleanup
                        sReader.Close()
                        sReader.Dispose()
                        sReader = Nothing

                        dataStream.Close()
                        dataresponse.Close()

                        dataresponse = Nothing
                        request = Nothing

                    Catch ex As Exception
                        ' Unlike the two earlier failures, this one does not exit. The loop
                        ' continues with the next address.
                        System.Console.WriteLine("request.GetResponse() Exception")
                        ' An error status comes as a WebException that holds the response; it is
                        ' closed, with its stream, as is one whose body failed to read.
                        If TypeOf ex Is WebException AndAlso dataresponse Is Nothing Then dataresponse = CType(ex, WebException).Response
                        If dataresponse IsNot Nothing Then dataresponse.Close()
                        dataStream.Close()
                        request = Nothing
                        ValueToUpdate = Nothing
                        dataArray = Nothing
                    End Try

                    ' Clean up the streams.
                    dataStream.Close()

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Replaces each listed punctuation character with an underscore and leaves letters, digits,
    ''' spaces, "-", "_", braces and line breaks as they are. Example: "Board (Rev. 1.0)" becomes
    ''' "Board _Rev_ 1_0_". Every gatherer calls it after label removal, so any labels must be
    ''' removed before this runs.
    ''' </summary>
    Public Function CleanString4Paths(ByVal Text2Clean As String) As String

        Dim cleanString As String = Text2Clean

        cleanString = cleanString.Replace("\", "_")
        cleanString = cleanString.Replace("/", "_")
        cleanString = cleanString.Replace(":", "_")
        cleanString = cleanString.Replace("~", "_")
        cleanString = cleanString.Replace("`", "_")
        cleanString = cleanString.Replace("!", "_")
        cleanString = cleanString.Replace("@", "_")
        cleanString = cleanString.Replace("#", "_")
        cleanString = cleanString.Replace("$", "_")
        cleanString = cleanString.Replace("%", "_")
        cleanString = cleanString.Replace("^", "_")
        cleanString = cleanString.Replace("&", "_")
        cleanString = cleanString.Replace("*", "_")
        cleanString = cleanString.Replace("(", "_")
        cleanString = cleanString.Replace(")", "_")
        cleanString = cleanString.Replace("=", "_")
        cleanString = cleanString.Replace("+", "_")
        cleanString = cleanString.Replace("|", "_")
        cleanString = cleanString.Replace("'", "_")
        cleanString = cleanString.Replace(";", "_")
        cleanString = cleanString.Replace("?", "_")
        cleanString = cleanString.Replace(">", "_")
        cleanString = cleanString.Replace(".", "_")
        cleanString = cleanString.Replace("<", "_")
        cleanString = cleanString.Replace(",", "_")
        cleanString = cleanString.Replace("""", "_")

        Return cleanString

    End Function

End Module
