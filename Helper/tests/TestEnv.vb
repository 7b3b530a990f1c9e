Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' The jobs share the machine's processes (tbMobileService, Welmero): one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh copy of the program per test, run as its user starts it, with HOME, the machine
''' registry (MONO_REGISTRY_PATH) and TMPDIR of its own inside the test's folder.
''' </summary>
Module TestEnv
    ''' <summary>
    ''' Where Helper.exe and the files NewApp copies are found.
    ''' </summary>
    Public ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly FakeProgram As String = Path.Combine(BinFolder, "FakeProgram")

    Public Function NewApp() As String
        ' "N" gives 32 hex digits without dashes, so each test gets its own folder; home, tmp and
        ' machine sit beside app in it.
        Dim strApp As String = Path.Combine(Path.GetTempPath(), "helpertest-" & Guid.NewGuid().ToString("N"), "app")
        Directory.CreateDirectory(Path.Combine(strApp, "Lang"))
        For Each strName As String In {"Helper.exe", "tbCmd.dll", "System.Json.dll", "libkernel32.so", "History.rtf", "Lang/en-US.lang", "Lang/zh-CN.lang"}
            File.Copy(Path.Combine(BinFolder, strName), Path.Combine(strApp, strName))
        Next
        ' HOME, TMPDIR and the document folder exist before Helper.exe starts; the machine folder
        ' is created only when SetRegKey needs it.
        For Each strDir As String In {HomeOf(strApp), TempOf(strApp), DocOf(strApp)}
            Directory.CreateDirectory(strDir)
        Next
        ' Every app starts in English unless the test writes another Language.
        WriteSetting(strApp, "Settings.ini", "Language", "en-US")
        Return strApp
    End Function

    Public Function HomeOf(ByVal strApp As String) As String
        Return Path.Combine(Path.GetDirectoryName(strApp), "home")
    End Function

    Public Function TempOf(ByVal strApp As String) As String
        Return Path.Combine(Path.GetDirectoryName(strApp), "tmp")
    End Function

    ''' <summary>The document folder, where Settings.ini, Server.ini and the logs are.</summary>
    Public Function DocOf(ByVal strApp As String) As String
        Return Path.Combine(HomeOf(strApp), "Welmero")
    End Function

    Public Sub WriteSetting(ByVal strApp As String, ByVal strIni As String, ByVal strKey As String, ByVal strValue As String)
        Dim strFile As String = Path.Combine(DocOf(strApp), strIni)
        Dim lines As New List(Of String)
        ' Drops earlier "key=" lines and keeps the rest; "[Setting]" is added only when nothing is
        ' left, so "Language=en-US" then zh-CN gives "[Setting]" and "Language=zh-CN".
        If File.Exists(strFile) Then lines.AddRange(File.ReadAllLines(strFile).Where(Function(l) Not l.StartsWith(strKey & "=")))
        If lines.Count = 0 Then lines.Add("[Setting]")
        lines.Add(strKey & "=" & strValue)
        File.WriteAllLines(strFile, lines)
    End Sub

    ''' <summary>A copy of the stand-in program (it records its arguments in &lt;file&gt;.args).</summary>
    Public Function PutProgram(ByVal strApp As String, ByVal strRelative As String) As String
        ' A relative path with folders, as "Service/tbMobileService.exe", gets them created;
        ' File.Copy throws if the file already exists.
        Dim strFile As String = Path.Combine(strApp, strRelative)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.Copy(FakeProgram, strFile)
        Return strFile
    End Function

    Public Function Start(ByVal strApp As String, ParamArray args As String()) As Process
        ' Each argument is wrapped in double quotes so paths with spaces stay one argument.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(strApp, "Helper.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.EnvironmentVariables("HOME") = HomeOf(strApp)
        info.EnvironmentVariables("TMPDIR") = TempOf(strApp)
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths; MONO_REGISTRY_PATH moves the
        ' machine registry into the test folder.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Path.GetDirectoryName(strApp), "machine")
        Return Process.Start(info)
    End Function

    Public Function Run(ByVal strApp As String, ParamArray args As String()) As Integer
        Using p As Process = Start(strApp, args)
            ' Fails the test if Helper.exe runs past 90 seconds; otherwise returns its exit code.
            Assert.True(p.WaitForExit(90000), "Helper.exe did not end")
            Return p.ExitCode
        End Using
    End Function

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal intSeconds As Integer = 20) As Boolean
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(intSeconds)
        ' Checks at least once and every 100 ms until the condition holds or the deadline passes.
        Do Until condition()
            If DateTime.Now > dtEnd Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub KillAll(ByVal strName As String)
        For Each p As Process In Process.GetProcessesByName(strName)
            Try
                ' A process can end between listing and Kill, so errors are ignored.
                p.Kill()
            Catch
            End Try
        Next
        ' Waits up to 10 seconds for them to disappear; a timeout is not reported.
        WaitFor(Function() Process.GetProcessesByName(strName).Length = 0, 10)
    End Sub

    Private Function RegFile(ByVal strApp As String, ByVal strHive As String, ByVal strKey As String) As String
        ' CurrentUser lives under HOME/.mono/registry and other hives under the machine folder,
        ' with the key lowercased and '\' turned into folders.
        Dim strRoot As String = If(strHive = "CurrentUser", Path.Combine(HomeOf(strApp), ".mono", "registry"), Path.Combine(Path.GetDirectoryName(strApp), "machine"))
        Return Path.Combine(strRoot, strHive, strKey.ToLower().Replace("\", "/"), "values.xml")
    End Function

    ''' <summary>A registry value as Mono keeps it in files; Nothing when absent.</summary>
    Public Function RegValue(ByVal strApp As String, ByVal strHive As String, ByVal strKey As String, ByVal strName As String) As String
        Dim strFile As String = RegFile(strApp, strHive, strKey)
        If Not File.Exists(strFile) Then Return Nothing
        ' The first value element with that name; Nothing when there is none.
        Dim value As XElement = XDocument.Load(strFile).Root.Elements("value").FirstOrDefault(Function(v) v.Attribute("name").Value = strName)
        Return If(value Is Nothing, Nothing, value.Value)
    End Function

    ''' <summary>Writes a key with string values (name, value, name, value, ...).</summary>
    Public Sub SetRegKey(ByVal strApp As String, ByVal strHive As String, ByVal strKey As String, ParamArray pairs As String())
        Dim values As New XElement("values")
        ' Pairs must come as name, value; an odd count makes pairs(i + 1) fail.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            values.Add(New XElement("value", New XAttribute("name", pairs(i)), New XAttribute("type", "string"), pairs(i + 1)))
        Next
        Dim strFile As String = RegFile(strApp, strHive, strKey)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        ' Overwrites the key's whole file.
        values.Save(strFile)
    End Sub

    ''' <summary>An update package: LiveUpdate.exe (this test program) and app.zip.</summary>
    Public Function UpdatePackage() As Byte()
        Using ms As New MemoryStream()
            ' The ZipArchive must be disposed before ToArray, since the archive's directory is
            ' written on dispose; ToArray still works on the closed MemoryStream.
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create)
                zip.CreateEntryFromFile(Reflection.Assembly.GetExecutingAssembly().Location, "LiveUpdate.exe")
                Using writer As New StreamWriter(zip.CreateEntry("app.zip").Open())
                    writer.Write("app")
                End Using
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>The id of the top-level X window titled strTitle; "" when none shows in time.</summary>
    Public Function FindWindow(ByVal strTitle As String) As String
        Dim strId As String = ""
        WaitFor(Function()
                    ' xwininfo lists top-level windows, one per line, as an id followed by the
                    ' quoted title.
                    Dim info As New ProcessStartInfo("xwininfo", "-root -children") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                    Using p As Process = Process.Start(info)
                        ' The quotes make the title match exactly rather than as part of a longer
                        ' one.
                        Dim strLine As String = p.StandardOutput.ReadToEnd().Split(ChrW(10)).FirstOrDefault(Function(l) l.Contains("""" & strTitle & """"))
                        p.WaitForExit()
                        If strLine IsNot Nothing Then strId = strLine.Trim().Split(" "c)(0)
                    End Using
                    Return strId.Length > 0
                End Function, 40)
        Return strId
    End Function

    Public Sub ClickWindow(ByVal strId As String, ByVal x As Integer, ByVal y As Integer)
        ' xdotool moves the pointer to (x, y) within that window and clicks button 1; the call
        ' waits until xdotool has ended.
        Process.Start(New ProcessStartInfo("xdotool", String.Format("mousemove --window {0} {1} {2} click 1", strId, x, y)) With {.UseShellExecute = False}).WaitForExit()
    End Sub
End Module

''' <summary>
''' A listener on 127.0.0.1 standing in for the servers the program talks to: a path in Routes
''' answers 200 with its text, any other 403. Every request is kept as "METHOD path|agent|body".
''' </summary>
Public Class TestServer
    Implements IDisposable

    Private ReadOnly mListener As New HttpListener()
    Public ReadOnly Property Url As String
    ''' <summary>
    ''' Keyed by path without the query string, so "update?v=..." is served from "/update".
    ''' </summary>
    Public ReadOnly Routes As New Dictionary(Of String, Byte())
    Public ReadOnly Requests As New List(Of String)

    Public Sub New()
        ' Port 0 lets the system pick a free port; it is released again so HttpListener can listen
        ' on it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        mListener.Prefixes.Add(Url)
        mListener.Start()
        ' A background thread does not keep the test process alive.
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub Answer(ByVal strPath As String, ByVal strText As String)
        ' Replaces any earlier answer, so a test can change a path's answer between runs.
        Routes(strPath) = Encoding.UTF8.GetBytes(strText)
    End Sub

    Public Function Count(ByVal strStart As String) As Integer
        ' Locked because Serve adds records from its own thread.
        SyncLock Requests
            ' Prefix match, so "GET /pkg.zip" counts every GET of that path.
            Return Requests.Where(Function(r) r.StartsWith(strStart)).Count()
        End SyncLock
    End Function

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ' Throws once Dispose closes the listener, which ends the loop and the thread.
                ctx = mListener.GetContext()
            Catch
                Return
            End Try
            ' The body is read in full before the request is recorded.
            Dim strBody As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
            SyncLock Requests
                Requests.Add(ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath & "|" & ctx.Request.UserAgent & "|" & strBody)
            End SyncLock
            Dim data As Byte() = Nothing
            If Routes.TryGetValue(ctx.Request.Url.AbsolutePath, data) Then
                ctx.Response.ContentLength64 = data.Length
                ' HEAD gets the length header but no body.
                If ctx.Request.HttpMethod <> "HEAD" Then ctx.Response.OutputStream.Write(data, 0, data.Length)
            Else
                ' An unknown path is refused, which the client sees as a failed request.
                ctx.Response.StatusCode = 403
            End If
            ctx.Response.Close()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Close()
    End Sub
End Class
