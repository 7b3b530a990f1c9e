Imports System.Runtime.InteropServices
Imports quameVik.CoreFoundation
Imports quameVik.Update

''' <summary>
''' One test a command, each through Helper.exe as its user starts it (the skin reload message
''' through the window that receives it).
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Per-user compatibility flags keyed by program path or name; the tests expect WINXPSP3 and
    ''' RUNASADMIN values here.
    ''' </summary>
    Private Const Layers As String = "Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers"
    ''' <summary>
    ''' The service's start command is expected under this key, as the value named ServiceTitle.
    ''' </summary>
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const ServiceTitle As String = "同步助手移动服务"
    ''' <summary>
    ''' The plug-in key whose Path value points at the add-in DLL; it lives under the LocalMachine
    ''' hive.
    ''' </summary>
    Private Const Mozilla As String = "SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1"

    ''' <summary>
    ''' Under the test HOME, where /lock is expected to leave the pinned shortcut and /u to remove
    ''' it.
    ''' </summary>
    Public Shared Function PinnedLink(ByVal strApp As String) As String
        Return Path.Combine(HomeOf(strApp), ".config", "Microsoft", "Internet Explorer", "Quick Launch", "User Pinned", "TaskBar", "Welmero.desktop")
    End Function

    ''' <summary>
    ''' Writes a desktop entry whose Exec line quotes this app's Welmero.exe, giving /lock a
    ''' shortcut to pin.
    ''' </summary>
    Public Shared Sub PutShortcut(ByVal strApp As String)
        Directory.CreateDirectory(Path.Combine(HomeOf(strApp), "Desktop"))
        File.WriteAllText(Path.Combine(HomeOf(strApp), "Desktop", "Welmero.desktop"), "[Desktop Entry]" & vbLf & "Exec=""" & Path.Combine(strApp, "Welmero.exe") & """" & vbLf)
    End Sub

    ''' <summary>
    ''' Settings.ini Language=zh-CN must give the history window that language's title; a click at
    ''' (400, 20) in it is expected to end Helper.exe within 20 seconds.
    ''' </summary>
    <Fact>
    Public Sub NoArgument_ShowsTheHistoryInTheSetLanguage_AndAClickCloses()
        Dim strApp As String = NewApp()
        WriteSetting(strApp, "Settings.ini", "Language", "zh-CN")
        Using p As Process = Start(strApp)
            Dim strWindow As String = FindWindow("更新日志")
            Assert.NotEqual("", strWindow)
            ClickWindow(strWindow, 400, 20)
            Assert.True(p.WaitForExit(20000))
        End Using
    End Sub

    <Fact>
    Public Sub Update_UpgradeNow_DownloadsUnzipsAndStartsLiveUpdate()
        Using server As New TestServer()
            Dim strApp As String = NewApp()
            Dim strMain As String = PutProgram(strApp, "Welmero.exe")
            ServeUpdate(server)
            ' Arguments as the test passes them: the mode, /notify, the main program, the product
            ' name, the update query URL, the log URL, then "1" and "0".
            Using p As Process = Start(strApp, "/update", "/notify", strMain, "Welmero", server.Url & "update?v=1.0.0.0&type=Welmero", server.Url & "log", "1", "0")
                Dim strWindow As String = FindWindow("Welmero Update")
                Assert.NotEqual("", strWindow)
                ' The point the test clicks to choose upgrading now; after that Helper.exe must
                ' exit within 60 seconds.
                ClickWindow(strWindow, 340, 337)
                Assert.True(p.WaitForExit(60000))
            End Using
            AssertLiveUpdateStarted(strApp, strMain)
        End Using
    End Sub

    <Fact>
    Public Sub SilentUpdate_DownloadsUnzipsAndStartsLiveUpdate()
        Using server As New TestServer()
            Dim strApp As String = NewApp()
            Dim strMain As String = PutProgram(strApp, "Welmero.exe")
            ServeUpdate(server)
            ' The silent mode shows no window and must exit with 0 after starting LiveUpdate.exe.
            Assert.Equal(0, Run(strApp, "/silentupdate", "/notify", strMain, "Welmero", server.Url & "update?v=1.0.0.0&type=Welmero", server.Url & "log", "1", "0"))
            AssertLiveUpdateStarted(strApp, strMain)
        End Using
    End Sub

    Public Shared Sub ServeUpdate(ByVal server As TestServer)
        server.Answer("/update", "1=2.0.0.1=" & server.Url & "pkg.zip")
        server.Answer("/log", "Version 2.0.0.1")
        ' Set as raw bytes because the zip is binary; Answer would UTF-8 encode text.
        server.Routes("/pkg.zip") = UpdatePackage()
    End Sub

    ''' <summary>
    ''' The package's LiveUpdate.exe is the test assembly, which writes its arguments, joined by
    ''' '|', to LiveUpdate.exe.args beside itself in TMPDIR/tbUpgrade.
    ''' </summary>
    Private Shared Sub AssertLiveUpdateStarted(ByVal strApp As String, ByVal strMain As String)
        Dim strArgs As String = Path.Combine(TempOf(strApp), "tbUpgrade", "LiveUpdate.exe.args")
        Assert.True(WaitFor(Function() File.Exists(strArgs)), "LiveUpdate.exe was not started")
        ' Expected: the main program, the extracted app.zip, the offered version and "1";
        ' Upgrade.dat in the app folder must keep the package's full length.
        Assert.Equal(strMain & "|" & Path.Combine(TempOf(strApp), "tbUpgrade", "app.zip") & "|2.0.0.1|1", File.ReadAllText(strArgs))
        Assert.Equal(UpdatePackage().Length, New FileInfo(Path.Combine(strApp, "Upgrade.dat")).Length)
    End Sub

    ''' <summary>
    ''' Puts the main program, the service under Service/ and an add-in under Addin/; returns the
    ''' path in the app root where /r is expected to move the service.
    ''' </summary>
    Public Shared Function PrepareRegister(ByVal strApp As String) As String
        PutProgram(strApp, "Welmero.exe")
        PutProgram(strApp, "Service/tbMobileService.exe")
        Directory.CreateDirectory(Path.Combine(strApp, "Addin"))
        File.Copy(Path.Combine(strApp, "Helper.exe"), Path.Combine(strApp, "Addin", "npWelmeroAddin.dll"))
        Return Path.Combine(strApp, "tbMobileService.exe")
    End Function

    <Fact>
    Public Sub Register_WritesProtocolsAndAddin_AndStartsTheService()
        Dim strApp As String = NewApp()
        Dim strService As String = PrepareRegister(strApp)
        Try
            Assert.Equal(0, Run(strApp, "/r"))
            Dim strCommand As String = Path.Combine(strApp, "Welmero.exe") & " ""%1"""
            Assert.Equal(strCommand, RegValue(strApp, "ClassesRoot", "welmero\shell\open\command", ""))
            Assert.Equal(strCommand, RegValue(strApp, "ClassesRoot", "tbtui\shell\open\command", ""))
            Assert.Equal(Path.Combine(strApp, "Addin\npWelmeroAddin.dll"), RegValue(strApp, "LocalMachine", Mozilla, "Path"))
            Assert.False(Directory.Exists(Path.Combine(strApp, "Service")))
            Assert.Equal(strService & " /start", RegValue(strApp, "CurrentUser", RunKey, ServiceTitle))
            Assert.True(WaitFor(Function() File.Exists(strService & ".args")), "the service was not started")
        Finally
            ' The service outlives Helper.exe; a copy left running would break later tests that
            ' count tbMobileService processes.
            KillAll("tbMobileService")
        End Try
    End Sub

    <Fact>
    Public Sub Unregister_UndoesRegister_StopsTheService_AndUnpins()
        Dim strApp As String = NewApp()
        PrepareRegister(strApp)
        PutShortcut(strApp)
        Try
            ' /lock pins the shortcut, so /u has a pinned link to remove as well as the
            ' registration.
            Run(strApp, "/r")
            Run(strApp, "/lock")
            ' Waits until the service runs, so the later empty-process check shows that /u itself
            ' stopped it.
            Assert.True(WaitFor(Function() Process.GetProcessesByName("tbMobileService").Length > 0))
            Assert.Equal(0, Run(strApp, "/u"))
            Assert.Null(RegValue(strApp, "ClassesRoot", "welmero\shell\open\command", ""))
            Assert.Null(RegValue(strApp, "ClassesRoot", "tbtui\shell\open\command", ""))
            Assert.Null(RegValue(strApp, "LocalMachine", Mozilla, "Path"))
            Assert.Null(RegValue(strApp, "CurrentUser", RunKey, ServiceTitle))
            Assert.Empty(Process.GetProcessesByName("tbMobileService"))
            Assert.False(File.Exists(PinnedLink(strApp)))
        Finally
            KillAll("tbMobileService")
        End Try
    End Sub

    <Fact>
    Public Sub Lock_PinsTheAppShortcut()
        Dim strApp As String = NewApp()
        PutProgram(strApp, "Welmero.exe")
        PutShortcut(strApp)
        ' /lock must exit with 0 and leave the shortcut pinned.
        Assert.Equal(0, Run(strApp, "/lock"))
        Assert.True(File.Exists(PinnedLink(strApp)))
    End Sub

    <Fact>
    Public Sub Restart_EndsTheRunningMainProgramAndStartsItAgain()
        Dim strApp As String = NewApp()
        Dim strMain As String = PutProgram(strApp, "Welmero.exe")
        ' Started directly with "first" as a first run of the main program; its .args file
        ' appearing shows it is running.
        Using running As Process = Process.Start(New ProcessStartInfo(strMain, "first") With {.UseShellExecute = False})
            Try
                Assert.True(WaitFor(Function() File.Exists(strMain & ".args")))
                Assert.Equal(0, Run(strApp, "/s"))
                Assert.True(running.WaitForExit(5000), "the running main program was not ended")
                ' The test expects a second line in the .args file once the main program has been
                ' started again.
                Assert.True(WaitFor(Function() File.ReadAllLines(strMain & ".args").Length = 2), "the main program was not started again")
            Finally
                KillAll("Welmero")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Open_MarksTheExeForXpMode_AndStartsTheMainProgram()
        Dim strApp As String = NewApp()
        Dim strMain As String = PutProgram(strApp, "Welmero.exe")
        Try
            ' The name is recorded under Layers as given, without a folder, and the main program
            ' must be started.
            Assert.Equal(0, Run(strApp, "/o", "Game.exe"))
            Assert.Equal("WINXPSP3", RegValue(strApp, "CurrentUser", Layers, "Game.exe"))
            Assert.True(WaitFor(Function() File.Exists(strMain & ".args")), "the main program was not started")
        Finally
            KillAll("Welmero")
        End Try
    End Sub

    ''' <summary>
    ''' Paths in TMPDIR for the account, the action parameters, the output account and the new user;
    ''' files(2) is left unwritten, since Helper.exe is expected to create it.
    ''' </summary>
    Public Shared Function WriteAppleFiles(ByVal strApp As String, ByVal strStore As String) As String()
        Dim files As String() = {"apple.xml", "para.xml", "new.xml", "user.xml"}.Select(Function(f) Path.Combine(TempOf(strApp), f)).ToArray()
        Common.Serialize(files(0), New AppleAccountInfo With {.AppleId = "me@example.com", .Password = "pw", .StoreUrl = strStore, .UserAgent = "Store/1.0"})
        Common.Serialize(files(1), New ActionPara With {.Params = "terms=3"})
        Common.Serialize(files(3), New quameVik.Update.AccountInfo With {.Email = "new@example.com", .Password = "pw2"})
        Return files
    End Function

    <Fact>
    Public Sub AppleAction_Agree_WritesTheAccountWithBuyParams()
        Using server As New TestServer()
            server.Answer("/store/agree", "pg=1&price=0")
            Dim strApp As String = NewApp()
            Dim files As String() = WriteAppleFiles(strApp, server.Url & "store")
            ' State 1 with the four files in this order; the trailing "7" is the action id.
            Assert.Equal(0, Run(strApp, "/appleaction", "1", files(0), files(1), files(2), files(3), "7"))
            ' Uri.EscapeDataString turns the '@' in the account id into %40.
            Assert.Equal("POST /store/agree|Store/1.0|appleId=me%40example.com&password=pw&terms=3", server.Requests.Single())
            Dim account As AppleAccountInfo = Common.Deserialize(Of AppleAccountInfo)(files(2))
            ' For agree, the store's answer is expected in AppleMsg of the output account.
            Assert.Equal("pg=1&price=0", account.AppleMsg)
            ' Every input file is expected to be deleted after the action.
            Assert.False(File.Exists(files(0)) OrElse File.Exists(files(1)) OrElse File.Exists(files(3)))
        End Using
    End Sub

    <Fact>
    Public Sub Repair_RunsTheCheckUnlessFixRedCrossIsOff()
        Dim strApp As String = NewApp()
        Dim strLog As String = Path.Combine(DocOf(strApp), "Log", "Exception.log")
        ' FixRedCross=False must skip the check, so its name must not reach Exception.log.
        WriteSetting(strApp, "Server.ini", "FixRedCross", "False")
        Assert.Equal(0, Run(strApp, "/repair"))
        ' Passes when the log is absent or lacks the name.
        Assert.False(File.Exists(strLog) AndAlso File.ReadAllText(strLog).Contains("CheckPatchExist"))
        ' An empty value must not count as off: the check runs and its name is logged.
        WriteSetting(strApp, "Server.ini", "FixRedCross", "")
        Assert.Equal(0, Run(strApp, "/repair"))
        Assert.Contains("CheckPatchExist", File.ReadAllText(strLog))
    End Sub

    <Fact>
    Public Sub BuildDatabase_ReturnsAtOnce_AfterTheRunAsAdminMark()
        Dim strApp As String = NewApp()
        Dim strMain As String = PutProgram(strApp, "Welmero.exe")
        ' Must exit with 0 at once, having marked the main program's full path RUNASADMIN.
        Assert.Equal(0, Run(strApp, "/buliddatabase"))
        Assert.Equal("RUNASADMIN", RegValue(strApp, "CurrentUser", Layers, strMain))
        ' /clear must remove that mark again.
        Assert.Equal(0, Run(strApp, "/buliddatabase", "/clear"))
        Assert.Null(RegValue(strApp, "CurrentUser", Layers, strMain))
    End Sub

    <Fact>
    Public Sub ReloadSkinMessage_ReskinsTheOpenWindows()
        ' Runs inside the test process: a Skin/red folder holding a 4x4 red btn_4_white.png in the
        ' app folder.
        Dim strSkin As String = Path.Combine(Folder.AppFolder, "Skin", "red")
        Directory.CreateDirectory(strSkin)
        Using bmp As New Bitmap(4, 4)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            bmp.Save(Path.Combine(strSkin, "btn_4_white.png"))
        End Using
        Dim form As New Helper.ReadMeForm()
        Dim ptr As IntPtr = IntPtr.Zero
        Try
            form.Show()
            ' Before the reload the close button's pixel (1, 1) must not be red, so the red
            ' afterwards can only come from the reload.
            Assert.NotEqual(Color.Red.ToArgb(), CType(form.btnClose.tbBackgroundImage, Bitmap).GetPixel(1, 1).ToArgb())
            Helper.IniClass.SetIniSectionKey("Setting", "Skin", "red", Folder.ConfigIniFile)
            Dim data As New COPYDATASTRUCT With {.lpData = "ReloadSkin"}
            ' Unmanaged memory holds the structure, since lParam carries it as a pointer; it is
            ' freed in Finally.
            ptr = Marshal.AllocHGlobal(Marshal.SizeOf(data))
            Marshal.StructureToPtr(data, ptr, False)
            ' &H4A is WM_COPYDATA; the wParam &HF120 and the "ReloadSkin" text are passed as they
            ' stand.
            Dim args As Object() = {Message.Create(form.Handle, &H4A, New IntPtr(&HF120), ptr)}
            ' WndProc is protected, so it is called through reflection rather than by posting the
            ' message.
            GetType(Helper.ReadMeForm).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, args)
            Assert.Equal(Color.Red.ToArgb(), CType(form.btnClose.tbBackgroundImage, Bitmap).GetPixel(1, 1).ToArgb())
        Finally
            form.Close()
            ' Clears the Skin setting and asks the shared Skin instance again, so the red skin is
            ' not left for later tests in this process.
            Helper.IniClass.SetIniSectionKey("Setting", "Skin", "", Folder.ConfigIniFile)
            quameVik.CoreReses.Skin.Instance().GetSkin(True)
            Directory.Delete(Path.Combine(Folder.AppFolder, "Skin"), True)
            ' Only when allocation got that far.
            If ptr <> IntPtr.Zero Then Marshal.FreeHGlobal(ptr)
        End Try
    End Sub

End Class
