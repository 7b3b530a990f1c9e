Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization

Namespace Global.quameVik.CoreFoundation

    Public Class Common
        ''' <summary>
        ''' One lock serves all three log files, so writes from different threads in this process
        ''' don't interleave.
        ''' </summary>
        Private Shared ReadOnly mLogLock As New Object()

        Public Shared Property CultureName As String = ""

        Public Shared Sub LogException(ByVal strText As String, Optional ByVal strCategory As String = "")
            WriteLog("Exception.log", strText, strCategory)
        End Sub

        Public Shared Sub Log(ByVal strText As String)
            WriteLog("Log.log", strText, "")
        End Sub

        Public Shared Sub LogTest(ByVal strText As String)
            WriteLog("Test.log", strText, "")
        End Sub

        ''' <summary>
        ''' Each line holds the local time as year-month-day hours:minutes:seconds, then the
        ''' category, then the text, then CRLF. An empty category leaves two spaces.
        ''' </summary>
        Private Shared Sub WriteLog(ByVal strFile As String, ByVal strText As String, ByVal strCategory As String)
            ' Every failure is swallowed, so logging never throws to its caller.
            Try
                Dim strFolder As String = Path.Combine(Folder.DocumentFolder, "Log")
                SyncLock mLogLock
                    ' Creating the folder each time does nothing if it already exists and restores
                    ' it if it was deleted.
                    Directory.CreateDirectory(strFolder)
                    File.AppendAllText(Path.Combine(strFolder, strFile), String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}{3}", DateTime.Now, strCategory, strText, vbCrLf), Encoding.UTF8)
                End SyncLock
            Catch
            End Try
        End Sub

        Public Shared Sub OpenExplorer(ByVal strUrl As String)
            Try
                ' Any failure to start the process is ignored without logging.
                Process.Start(strUrl)
            Catch
            End Try
        End Sub

        Public Shared Sub Serialize(ByVal strFile As String, ByVal obj As Object)
            ' FileMode.Create truncates an existing file. The serializer is built from the
            ' object's runtime type, so a derived class is written as itself.
            Using stream As New FileStream(strFile, FileMode.Create)
                Dim serializer As New XmlSerializer(obj.GetType())
                serializer.Serialize(stream, obj)
            End Using
        End Sub

        Public Shared Function Deserialize(Of T)(ByVal strFile As String) As T
            ' The file must exist and hold XML for T; otherwise the exception reaches the caller.
            Using stream As New FileStream(strFile, FileMode.Open, FileAccess.Read)
                Dim serializer As New XmlSerializer(GetType(T))
                Return CType(serializer.Deserialize(stream), T)
            End Using
        End Function

        Public Shared Function ToHexString(ByVal bytes As Byte()) As String
            Dim sb As New StringBuilder()
            For Each b As Byte In bytes
                ' Two lowercase hex digits per byte, so {10, 255} gives "0aff".
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Function

        Public Shared Function CreateFont(ByVal strName As String, ByVal sngSize As Single, ByVal style As FontStyle) As Font
            Return New Font(strName, sngSize, style)
        End Function

        Public Shared Function IsVshostMode() As Boolean
            ' ProcessName has no ".exe", so a process running under the debugger's hosting process
            ' ends in ".vshost".
            Return Process.GetCurrentProcess().ProcessName.ToLower().EndsWith(".vshost")
        End Function

        ''' <summary>
        ''' The main program in the app folder carries file version 3.x.
        ''' </summary>
        Public Shared Function VerIs30() As Boolean
            Try
                ' Appending "" turns a missing FileVersion into an empty string, which fails the
                ' test. "3.0.1" passes; "30.1" doesn't, because the dot is required.
                Dim strVersion As String = FileVersionInfo.GetVersionInfo(Folder.AppFile).FileVersion & ""
                Return strVersion.StartsWith("3.")
            Catch
                Return False
            End Try
        End Function
    End Class

    Public Class Utility

        Public Shared Sub WaitSeconds(ByVal dblSeconds As Double)
            Dim dtEnd As DateTime = DateTime.Now.AddSeconds(dblSeconds)
            ' Pumps window messages every 10 ms so the UI keeps responding. Event handlers, clicks
            ' included, can run while this waits.
            Do While DateTime.Now < dtEnd
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
        End Sub

        ''' <summary>
        ''' The edition switch, read like ForcedToUpgrade and FixRedCross from the server ini.
        ''' </summary>
        Public Shared Function IsPanda() As Boolean
            ' The comparison ignores case, and any other value gives False.
            Return Global.Helper.IniClass.GetIniSectionKey("Setting", "IsPanda", Folder.ConfigServerIniFile).ToLower() = "true"
        End Function

        Public Shared Function GetContentStringFromUrl(ByVal strUrl As String, ByVal encoding As Encoding, ByVal intTimeout As Integer) As String
            Try
                Dim request As WebRequest = WebRequest.Create(strUrl)
                ' The timeout is in milliseconds here, unlike DownLoadFile, which takes seconds.
                request.Timeout = intTimeout
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream(), encoding)
                    Return reader.ReadToEnd()
                End Using
            Catch ex As Exception
                Common.LogException(ex.ToString(), "GetContentStringFromUrl")
                ' A failure returns "" after logging, the same result as an empty response body.
                Return ""
            End Try
        End Function

        Public Shared Function GetParamValueFromQuery(ByVal strName As String, ByVal strUrl As String) As String
            Dim index As Integer = strUrl.IndexOf("?"c)
            If index < 0 Then Return ""
            For Each strPair As String In strUrl.Substring(index + 1).Split("&"c)
                ' Splitting into at most two parts lets the value itself contain "=".
                Dim pair As String() = strPair.Split(New Char() {"="c}, 2)
                ' Names match ignoring case, the first match wins, and a pair without "=" is
                ' skipped. For "a.htm?ID=7&id=8" and name "id", the result is "7". Percent-escapes
                ' are decoded, but "+" stays "+".
                If String.Compare(pair(0), strName, True) = 0 AndAlso pair.Length = 2 Then
                    Return Uri.UnescapeDataString(pair(1))
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The Content-Length the server names for the url, -1 when it names none or fails.
        ''' </summary>
        Public Shared Function GetFileSizeByUrl(ByVal strUrl As String) As Long
            Try
                Dim request As WebRequest = WebRequest.Create(strUrl)
                ' A HEAD request fetches only the headers, not the body.
                request.Method = "HEAD"
                Using response As WebResponse = request.GetResponse()
                    ' WebResponse reports -1 when the server sends no Content-Length.
                    Return response.ContentLength
                End Using
            Catch ex As Exception
                Common.LogException(ex.ToString(), "GetFileSizeByUrl")
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Downloads the url to strFile, raising callback as bytes arrive; True when the whole body came.
        ''' </summary>
        Public Shared Function DownLoadFile(ByVal strUrl As String, ByVal strFile As String, ByVal intTimeoutSeconds As Integer, ByVal callback As EventHandler(Of DownLoadEventArgs)) As Boolean
            Try
                Dim request As WebRequest = WebRequest.Create(strUrl)
                ' Converts seconds to milliseconds. The timeout covers getting the response, not
                ' the reading loop below.
                request.Timeout = intTimeoutSeconds * 1000
                ' File.Create overwrites any existing file, and a failed download leaves the
                ' partly written file in place.
                Using response As WebResponse = request.GetResponse(), input As Stream = response.GetResponseStream(), output As FileStream = File.Create(strFile)
                    Dim length As Long = response.ContentLength
                    Dim received As Long = 0
                    Dim buffer(8191) As Byte
                    Do
                        Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                        If count <= 0 Then Exit Do
                        output.Write(buffer, 0, count)
                        received += count
                        ' Raised after each chunk on the calling thread, with the url string as
                        ' sender and the running total as ReceiveLength.
                        If callback IsNot Nothing Then callback(strUrl, New DownLoadEventArgs(length, received))
                    Loop
                    ' With a length of 1000, receiving 1000 bytes gives True and a shorter stream
                    ' gives False. With no length (-1), any amount counts as complete.
                    Return length < 0 OrElse received = length
                End Using
            Catch ex As Exception
                Common.LogException(ex.ToString(), "DownLoadFile")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Extracts every entry of the zip into strFolder; the count of files, -1 on failure.
        ''' </summary>
        Public Shared Function unzip(ByVal strZipFile As String, ByVal strFolder As String) As Integer
            Try
                Dim count As Integer = 0
                Using archive As ZipArchive = ZipFile.OpenRead(strZipFile)
                    For Each entry As ZipArchiveEntry In archive.Entries
                        ' FullName may contain folders, so the target's folder is created first.
                        Dim strTarget As String = Path.Combine(strFolder, entry.FullName)
                        Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                        ' Entries with an empty Name are folder entries: their folder is created
                        ' but not counted. A zip holding "a/" and "a/b.txt" returns 1.
                        If entry.Name.Length > 0 Then
                            entry.ExtractToFile(strTarget, True)
                            count += 1
                        End If
                    Next
                End Using
                Return count
            Catch ex As Exception
                Common.LogException(ex.ToString(), "unzip")
                ' On failure, files already extracted stay in the folder.
                Return -1
            End Try
        End Function
    End Class

    Public Enum OSType
        Other
        win7
        win17
        win8
        win81
    End Enum

    Public Class OSHelper
        Public Shared ReadOnly Property OverWin7 As Boolean
            Get
                ' True for Windows 6.1 and every later version number, including 10.0.
                Return Environment.OSVersion.Version >= New Version(6, 1)
            End Get
        End Property

        ''' <summary>
        ''' Windows 6.0, 6.1, 6.2 and 6.3 in the order MakeDownloadUrlName names them.
        ''' </summary>
        Public Shared ReadOnly Property OSType As OSType
            Get
                Dim ver As Version = Environment.OSVersion.Version
                ' Version 6.2 has minor 2, and 2 + 1 = 3, which gives win8. Any major version
                ' other than 6 gives Other.
                If ver.Major = 6 AndAlso ver.Minor <= 3 Then Return CType(ver.Minor + 1, OSType)
                Return OSType.Other
            End Get
        End Property
    End Class

    Public Class LanguageInfo
        Public Property LangName As String
    End Class

    ''' <summary>
    ''' The texts of one language, read from Lang\&lt;culture&gt;.lang (key=value lines) beside the program.
    ''' A culture without a file falls back to zh-CN for Chinese, else en-US.
    ''' </summary>
    Public Class LanguageInterface
        Private Shared ReadOnly mInstances As New Dictionary(Of String, LanguageInterface)
        ''' <summary>
        ''' Keys are matched ignoring case.
        ''' </summary>
        Private ReadOnly mTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property CurrentLanguage As New LanguageInfo()

        ''' <summary>
        ''' Each culture name is loaded once and cached for the life of the process.
        ''' </summary>
        Public Shared Function Instance(ByVal culture As Globalization.CultureInfo) As LanguageInterface
            SyncLock mInstances
                If Not mInstances.ContainsKey(culture.Name) Then
                    mInstances(culture.Name) = New LanguageInterface(culture.Name)
                End If
                Return mInstances(culture.Name)
            End SyncLock
        End Function

        Private Sub New(ByVal strName As String)
            If Not File.Exists(Path.Combine(Folder.LangFolder, strName & ".lang")) Then
                ' Without a file, "zh-TW" falls back to zh-CN and "fr-FR" to en-US. If that file
                ' is missing too, no texts load and GetString returns every key unchanged.
                strName = If(strName.StartsWith("zh"), "zh-CN", "en-US")
            End If
            CurrentLanguage.LangName = strName
            Dim strFile As String = Path.Combine(Folder.LangFolder, strName & ".lang")
            If Not File.Exists(strFile) Then Return
            For Each strLine As String In File.ReadAllLines(strFile, Encoding.UTF8)
                Dim index As Integer = strLine.IndexOf("="c)
                ' Splits at the first "=", so values may contain "=". Lines with no "=" or
                ' starting with it are skipped, a repeated key keeps its last value, and a literal
                ' \n becomes a line break. Only the key is trimmed.
                If index > 0 Then mTexts(strLine.Substring(0, index).Trim()) = strLine.Substring(index + 1).Replace("\n", vbCrLf)
            Next
        End Sub

        Public Function GetString(ByVal strKey As String) As String
            Dim strValue As String = Nothing
            If mTexts.TryGetValue(strKey, strValue) Then Return strValue
            ' A missing key returns the key itself, so the UI shows some text rather than nothing.
            Return strKey
        End Function
    End Class

    Public Class DownLoadEventArgs
        Inherits EventArgs

        Public ReadOnly Property Length As Long
        Public ReadOnly Property ReceiveLength As Long

        ''' <summary>
        ''' Length is -1 when the server named no size (see DownLoadFile).
        ''' </summary>
        Public Sub New(ByVal lngLength As Long, ByVal lngReceiveLength As Long)
            Length = lngLength
            ReceiveLength = lngReceiveLength
        End Sub
    End Class

    ''' <summary>
    ''' The fields follow the order of the Win32 COPYDATASTRUCT.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As String
    End Structure

    ''' <summary>
    ''' The user agent that the account action forms send.
    ''' </summary>
    Public Class WininetManager
        ''' <summary>
        ''' Empty until SetUserAgent writes the backing field; the property itself has no setter.
        ''' </summary>
        Public Shared ReadOnly Property UserAgent As String = ""

        Public Shared Sub SetUserAgent(ByVal strUserAgent As String)
            _UserAgent = strUserAgent
        End Sub
    End Class

End Namespace
