Imports System.Globalization
Imports quameVik.CoreFoundation
Imports quameVik.Update

''' <summary>
''' The rules, branches and error paths the jobs rest on.
''' </summary>
Public Class RuleTests

    Private Const Mozilla As String = "SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1"

    ''' <summary>
    ''' Writes Language to the config ini, opens ReadMeForm in-process and returns the close button
    ''' text and the title; Using disposes the form.
    ''' </summary>
    Private Shared Function ShowHistoryWindow(ByVal strLanguage As String) As String()
        Helper.IniClass.SetIniSectionKey("Setting", "Language", strLanguage, Folder.ConfigIniFile)
        Using form As New Helper.ReadMeForm()
            form.Show()
            Return {form.btnClose.Text, form.Text}
        End Using
    End Function

    ''' <summary>
    ''' zh-CN, zh-TW and ja-JP have their own button text and title; vi-VN gets its own button text
    ''' but the "ReadMe" title; fr-FR falls back fully to "Close(&amp;C)" and "ReadMe".
    ''' </summary>
    <Theory>
    <InlineData("zh-CN", "关闭(&C)", "更新日志")>
    <InlineData("zh-TW", "關閉(&C)", "更新日誌")>
    <InlineData("ja-JP", "閉じる(&C)", "更新日記")>
    <InlineData("vi-VN", "Đóng(&C)", "ReadMe")>
    <InlineData("fr-FR", "Close(&C)", "ReadMe")>
    Public Sub HistoryWindow_TextFollowsTheSetLanguage(ByVal strLanguage As String, ByVal strButton As String, ByVal strTitle As String)
        Assert.Equal({strButton, strTitle}, ShowHistoryWindow(strLanguage))
    End Sub

    <Fact>
    Public Sub HistoryWindow_WithoutALanguage_FollowsTheInstalledCulture()
        Dim strApp As String = NewApp()
        WriteSetting(strApp, "Settings.ini", "Language", "")
        ' Helper.exe alone runs under LANG=zh_TW.UTF-8 (LC_ALL, which Mono reads first, unset).
        Dim strLang As String = Environment.GetEnvironmentVariable("LANG")
        Dim strLcAll As String = Environment.GetEnvironmentVariable("LC_ALL")
        ' Set on this process before Start because Start copies the current environment into the
        ' child; restored right after.
        Environment.SetEnvironmentVariable("LANG", "zh_TW.UTF-8")
        Environment.SetEnvironmentVariable("LC_ALL", Nothing)
        Using p As Process = Start(strApp)
            Environment.SetEnvironmentVariable("LANG", strLang)
            Environment.SetEnvironmentVariable("LC_ALL", strLcAll)
            ' The empty Language must lead to the zh-TW title.
            Assert.NotEqual("", FindWindow("更新日誌"))
            ' Nothing closes this window, so the process is killed.
            p.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub Language_HoldsEveryKeyTheFormsAsk_AndOtherCulturesFallBack()
        ' Every key the forms ask for; the test takes a result equal to the key as a missing
        ' string.
        Dim keys As String() = {"App.Button.Update", "Common.Info", "Download.Cell.DoenloadCompleted", "Main.Message.CheckingUpgrade",
            "Main.Message.DownloadingNewVersion", "Main.Message.NetworkDisconnectCanNotUpgrade", "Main.Message.UpdateNow",
            "Main.Message.UpdatedNewVersion", "Main.Upgrade.Button.UpgradeAtOnce", "Main.Upgrade.Button.UpgradeLater",
            "Main.Upgrade.Label.UpgradeInfo", "Main.Upgrade.Text", "Update.Message.GoToWebSite"}
        For Each strCulture As String In {"zh-CN", "en-US"}
            Dim lang As LanguageInterface = LanguageInterface.Instance(New CultureInfo(strCulture))
            Assert.Equal(strCulture, lang.CurrentLanguage.LangName)
            ' Both shipped languages must translate each key.
            Assert.All(keys, Sub(k) Assert.NotEqual(k, lang.GetString(k)))
        Next
        ' zh-TW is expected to fall back to zh-CN, and ja-JP to en-US, whose "Later" it then
        ' shows.
        Assert.Equal("zh-CN", LanguageInterface.Instance(New CultureInfo("zh-TW")).CurrentLanguage.LangName)
        Assert.Equal("en-US", LanguageInterface.Instance(New CultureInfo("ja-JP")).CurrentLanguage.LangName)
        Assert.Equal("Later", LanguageInterface.Instance(New CultureInfo("ja-JP")).GetString("Main.Upgrade.Button.UpgradeLater"))
    End Sub

    <Fact>
    Public Sub SilentUpdate_NoNewVersion_SameLengthFile_AndABrokenPackage()
        Using server As New TestServer()
            ' No new version: nothing is downloaded.
            Dim strApp As String = NewApp()
            Dim strMain As String = PutProgram(strApp, "Welmero.exe")
            Dim args As String() = {"/silentupdate", "/notify", strMain, "Welmero", server.Url & "update?v=1.0.0.0&type=Welmero", server.Url & "log", "0", "0"}
            ' Answer "0" means no update: Helper.exe must exit with 0 and fetch no package.
            server.Answer("/update", "0")
            Assert.Equal(0, Run(strApp, args))
            Assert.False(File.Exists(Path.Combine(strApp, "Upgrade.dat")))
            Assert.Equal(0, server.Count("GET /pkg.zip"))

            ' An Upgrade.dat of the package's length is taken as downloaded.
            JobTests.ServeUpdate(server)
            ' Same bytes, so same length: the test expects no GET and LiveUpdate.exe still
            ' started.
            File.WriteAllBytes(Path.Combine(strApp, "Upgrade.dat"), UpdatePackage())
            Assert.Equal(0, Run(strApp, args))
            Assert.Equal(0, server.Count("GET /pkg.zip"))
            Dim strStarted As String = Path.Combine(TempOf(strApp), "tbUpgrade", "LiveUpdate.exe.args")
            Assert.True(WaitFor(Function() File.Exists(strStarted)))

            ' A package that is no zip is dropped and nothing is started.
            Dim strBroken As String = NewApp()
            strMain = PutProgram(strBroken, "Welmero.exe")
            args(2) = strMain
            server.Answer("/pkg.zip", "not a zip")
            Assert.Equal(0, Run(strBroken, args))
            ' Count is cumulative over the server's life; 1 here proves this run fetched the
            ' package once, since parts one and two fetched nothing.
            Assert.Equal(1, server.Count("GET /pkg.zip"))
            Assert.False(File.Exists(Path.Combine(strBroken, "Upgrade.dat")))
            Assert.False(File.Exists(Path.Combine(TempOf(strBroken), "tbUpgrade", "LiveUpdate.exe.args")))

            ' A package whose MD5 differs from the one the server gives is dropped; a matching one starts.
            JobTests.ServeUpdate(server)
            For Each blnMatch As Boolean In {False, True}
                Dim strChecked As String = NewApp()
                ' 16 hash bytes give 32 hex digits; the mismatch case sends 32 zeros instead.
                Dim strMd5 As String = If(blnMatch, Common.ToHexString(Security.Cryptography.MD5.Create().ComputeHash(server.Routes("/pkg.zip"))), New String("0"c, 32))
                ' The longer answer adds the log URL, the MD5 and a last "0" after the package
                ' URL.
                server.Answer("/update", "1=2.0.0.1=" & server.Url & "pkg.zip=" & server.Url & "log=" & strMd5 & "=0")
                Assert.Equal(0, Run(strChecked, {"/silentupdate", "/notify", PutProgram(strChecked, "Welmero.exe"), "AirDroid", server.Url & "update", server.Url & "log", "0", "0"}))
                Assert.Equal(blnMatch, File.Exists(Path.Combine(strChecked, "Upgrade.dat")))
                Dim strArgs As String = Path.Combine(TempOf(strChecked), "tbUpgrade", "LiveUpdate.exe.args")
                ' With 0 seconds WaitFor gives up after about one 100 ms sleep instead of 20
                ' seconds; Run has already waited for Helper.exe to end.
                Assert.Equal(blnMatch, WaitFor(Function() File.Exists(strArgs), If(blnMatch, 20, 0)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CompareVersion_ANumberTokenBeyondInteger_IsComparedAsLong()
        ' 9999999999 is beyond Int32.MaxValue (2147483647), so only a Long comparison returns the
        ' greater version here.
        Assert.Equal("1.0.9999999999", Helper.VersionCompare.CompareVersion("1.0.5", "1.0.9999999999"))
    End Sub

    <Fact>
    Public Sub Register_LeavesTbLiteAndANewerAddin_ReplacesAnOlderOne()
        Dim strApp As String = NewApp()
        JobTests.PrepareRegister(strApp)
        Try
            Dim strTbLite As String = PutProgram(strApp, "tbLite/tbLite.exe")
            ' SetRegKey rewrites the whole key, so any value it does not list is gone.
            SetRegKey(strApp, "ClassesRoot", "welmero\shell\open\command", "", strTbLite & " ""%1""")
            Dim strOther As String = Path.Combine(strApp, "tbLite", "np.dll")
            File.WriteAllText(strOther, "")
            SetRegKey(strApp, "LocalMachine", Mozilla, "Path", strOther, "Version", "9.0.0.0")
            Run(strApp, "/r")
            Assert.Equal(strTbLite & " ""%1""", RegValue(strApp, "ClassesRoot", "welmero\shell\open\command", ""))
            Assert.Equal(strOther, RegValue(strApp, "LocalMachine", Mozilla, "Path"))

            ' Another existing Welmero.exe keeps its welmero key too.
            Dim strOtherMain As String = PutProgram(strApp, "old/Welmero.exe")
            SetRegKey(strApp, "ClassesRoot", "welmero\shell\open\command", "", strOtherMain & " ""%1""")
            Run(strApp, "/r")
            Assert.Equal(strOtherMain & " ""%1""", RegValue(strApp, "ClassesRoot", "welmero\shell\open\command", ""))

            SetRegKey(strApp, "LocalMachine", Mozilla, "Path", strOther, "Version", "0.5.0.0")
            Run(strApp, "/r")
            Assert.Equal(Path.Combine(strApp, "Addin\npWelmeroAddin.dll"), RegValue(strApp, "LocalMachine", Mozilla, "Path"))
        Finally
            KillAll("tbMobileService")
        End Try
    End Sub

    <Fact>
    Public Sub Unregister_HandsTheProtocolsBackToAnInstalledTbLite()
        Dim strApp As String = NewApp()
        JobTests.PrepareRegister(strApp)
        Try
            Dim strTbLite As String = PutProgram(strApp, "tbLite/tbLite.exe")
            ' tbLite gets its own add-in copy that /u can hand the plug-in key back to.
            Directory.CreateDirectory(Path.Combine(strApp, "tbLite", "Addin"))
            File.Copy(Path.Combine(strApp, "Helper.exe"), Path.Combine(strApp, "tbLite", "Addin", "npWelmeroAddin.dll"))
            Run(strApp, "/r")
            ' Added after /r, so /r did not see this uninstall entry; /u is expected to find it.
            SetRegKey(strApp, "LocalMachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\WelmeroLite", "UninstallString", Path.Combine(strApp, "tbLite", "uninst.exe"))
            Run(strApp, "/u")
            Assert.Equal(strTbLite & " ""%1""", RegValue(strApp, "ClassesRoot", "welmero\shell\open\command", ""))
            Assert.Equal(strTbLite & " ""%1""", RegValue(strApp, "ClassesRoot", "tbtui\shell\open\command", ""))
            Assert.Equal(Path.Combine(strApp, "tbLite", "Addin\npWelmeroAddin.dll"), RegValue(strApp, "LocalMachine", Mozilla, "Path"))
        Finally
            KillAll("tbMobileService")
        End Try
    End Sub

    ''' <summary>
    ''' States 2 to 5; register sends the new user's fields instead of ActionPara, and activeemail
    ''' adds actionId from the last argument.
    ''' </summary>
    <Theory>
    <InlineData(2, "POST /store/changemethodtype|Store/1.0|appleId=me%40example.com&password=pw&terms=3")>
    <InlineData(3, "POST /store/editaddress|Store/1.0|appleId=me%40example.com&password=pw&terms=3")>
    <InlineData(4, "POST /store/register|Store/1.0|appleId=me%40example.com&password=pw&email=new%40example.com&newPassword=pw2")>
    <InlineData(5, "POST /store/activeemail|Store/1.0|appleId=me%40example.com&password=pw&terms=3&actionId=7")>
    Public Sub AppleAction_EachStateRunsItsAction(ByVal intState As Integer, ByVal strRequest As String)
        Using server As New TestServer()
            Dim strApp As String = NewApp()
            Dim files As String() = JobTests.WriteAppleFiles(strApp, server.Url & "store")
            ' Takes "POST /store/x" before the first '|' and drops "POST " to get the route
            ' "/store/x".
            server.Answer(strRequest.Split("|"c)(0).Substring(5), "ok")
            Assert.Equal(0, Run(strApp, "/appleaction", intState.ToString(), files(0), files(1), files(2), files(3), "7"))
            Assert.Equal(strRequest, server.Requests.Single())
            ' The output account is written for these states, but its AppleMsg stays empty though
            ' the server answered "ok".
            Assert.Equal("", Common.Deserialize(Of AppleAccountInfo)(files(2)).AppleMsg)
        End Using
    End Sub

    <Fact>
    Public Sub AppleAction_RefusedOrWithoutAccount_WritesNothing()
        Using server As New TestServer()
            Dim strApp As String = NewApp()
            Dim files As String() = JobTests.WriteAppleFiles(strApp, server.Url & "store")
            ' No route is answered, so the server returns 403 and the agree action fails; no
            ' output account may be written.
            Assert.Equal(0, Run(strApp, "/appleaction", "1", files(0), files(1), files(2), files(3), "7"))
            Assert.Equal(1, server.Requests.Count)
            Assert.False(File.Exists(files(2)))

            ' Same command again: the request count stays at 1, so this run must send nothing and
            ' still write no output account.
            Assert.Equal(0, Run(strApp, "/appleaction", "1", files(0), files(1), files(2), files(3), "7"))
            Assert.Equal(1, server.Requests.Count)
            Assert.False(File.Exists(files(2)))
        End Using
    End Sub

    <Fact>
    Public Sub Statistics_RowsAreKeptSavedSentAndDropped()
        Dim entry As Type = GetType(Helper.IniClass).Assembly.GetType("Helper.ApplicationEntry")
        ' A private static method, reached by reflection, adds one statistics row.
        Dim addRow As Reflection.MethodInfo = entry.GetMethod("GetOperateActionInfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim db As ActionCollectDB = ActionCollectDB.GetInstance(ActionCollectType.Helper)
        addRow.Invoke(Nothing, New Object() {ModelKey.修复红叉弹窗, ActionDataType.成功下载KB3097877, FunctionSucceed.失败, ""})
        db.SaveDataTable()

        Using server As New TestServer()
            Helper.IniClass.SetIniSectionKey("Setting", "StatisticsUrl", server.Url & "collect", Folder.ConfigServerIniFile)
            ' A new instance, so the row must come back from what SaveDataTable stored.
            Dim reopened As New ActionCollectDB(ActionCollectType.Helper)
            ' Unanswered path gives 403, so sending fails and the row must be kept.
            Assert.False(reopened.SendDataToServer(0, True, "1.0.0.0"))
            server.Answer("/collect", "")
            Assert.True(reopened.SendDataToServer(0, True, "1.0.0.0"))
            ' The stored record is "METHOD path|agent|body", so index 2 is the JSON body.
            Dim sent As JsonObject = CType(JsonValue.Parse(server.Requests.Last().Split("|"c)(2)), JsonObject)
            Assert.Equal("1.0.0.0", CStr(sent("version")))
            Dim row As JsonValue = CType(sent("data"), JsonArray).Single()
            ' The three enum values are expected to be sent as the numbers "1", "2" and "2".
            Assert.Equal("1", CStr(row("model")))
            Assert.Equal("2", CStr(row("dataType")))
            Assert.Equal("2", CStr(row("succeed")))
            ' The sent row must have been dropped: the third send reports False and makes no
            ' request, leaving two POSTs.
            Assert.False(reopened.SendDataToServer(0, True, "1.0.0.0"))
            Assert.Equal(2, server.Count("POST /collect"))
        End Using
    End Sub

End Class
