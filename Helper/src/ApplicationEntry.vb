Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports System.Collections.ObjectModel
Imports quameVik.CoreFoundation
Imports quameVik.Update
Imports System.Management


''' <summary>
''' Entry module for a helper executable. Main reads the first command-line switch and performs one
''' maintenance job per run: registering or removing URL protocols and browser add-ins, restarting
''' the main program, running update or account action forms, or offering a patch repair. Shared
''' fields hold the service paths and the Run-key title used by the service start-up helpers.
''' </summary>
Module ApplicationEntry

    ''' <summary>
    ''' Final location of the mobile service executable in the application folder.
    ''' StarttbMobileService moves a staged copy here, and AutoRun writes this path into the Run
    ''' key.
    ''' </summary>
    Dim mtbMobileServicePath As String = Path.Combine(quameVik.CoreFoundation.Folder.AppFolder, "tbMobileService.exe")
    ''' <summary>
    ''' Staging folder. When it holds a service executable, StarttbMobileService moves that file to
    ''' the path above and then removes the folder.
    ''' </summary>
    Dim mServicePath As String = Path.Combine(quameVik.CoreFoundation.Folder.AppFolder, "Service")
    ''' <summary>
    ''' Used as the value name under the current user's Run key, so AutoRun, CheckAutoRunStatus and
    ''' DeleteAutoRun all find the same entry by it.
    ''' </summary>
    Dim mStrTitle As String = "同步助手移动服务"

    ''' <summary>
    ''' Windows Forms dialogs are shown directly from this thread, so the main thread needs a
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread()>
    Sub Main()
        Dim strRunType As String = ""
        Try
            ' Run-as-admin flags are written, or cleared with /clear, before any switch is
            ' handled, for every app type except tbAnyDroid.
            If (Folder.AppType <> RunType.tbAnyDroid) Then
                OperateRunAsAdmin()
            End If

            ' When launched with no arguments, the helper only shows the history document and
            ' exits.
            If My.Application.CommandLineArgs.Count = 0 Then
                ShowHistory()
                Return
            End If

            ' Only the first argument chooses the action. It is lowered so switches match
            ' regardless of case, while each handler reads later arguments exactly as given.
            strRunType = (My.Application.CommandLineArgs(0)).ToLower()
            Select Case strRunType
                ' Accepted, but returns without doing anything.
                Case "/buliddatabase"
                    Return
                Case "/lock"
                    LockAppIcon(True)
                Case "/r"
                    RegistertbAddin()
                Case "/u"
                    ' On uninstall, protocols and add-ins are handed back or removed before the
                    ' taskbar shortcut is unpinned.
                    UnRegistertbAddin()
                    LockAppIcon(False)
                Case "/s"
                    RestartWelmero()
                Case "/o"
                    OpenWelmero()
                Case "/update"
                    CheckUpdate(My.Application.CommandLineArgs, False)
                    Return
                Case "/silentupdate"
                    CheckUpdate(My.Application.CommandLineArgs, True)
                Case "/appleaction"
                    ' The account forms run on a separate STA thread marked as background. A
                    ' background thread does not keep the process alive, so Main polls below until
                    ' it ends instead of returning at once.
                    Dim td As System.Threading.Thread = New System.Threading.Thread(AddressOf AppleAction)
                    td.IsBackground = True
                    td.SetApartmentState(System.Threading.ApartmentState.STA)
                    td.Start(My.Application.CommandLineArgs)

                    ' Polls every 0.1 seconds; either a Stopped state or IsAlive being False ends
                    ' the wait.
                    While True
                        quameVik.CoreFoundation.Utility.WaitSeconds(0.1)
                        If td.ThreadState = System.Threading.ThreadState.Stopped Then
                            Exit While
                        End If
                        If td.IsAlive = False Then
                            Exit While
                        End If
                    End While

                Case "/repair" ''助手启动前先提示启动，用户可选择修复
                    ' Runs the repair check on a worker thread and waits for it, in the same way
                    ' as /appleaction.
                    DoRepairThread()
            End Select
        Catch expErr As System.Exception
            ' Any failure in dispatch is logged, and the helper then exits normally.
            Common.LogException(expErr.ToString, "Helper.Main")
        End Try
    End Sub

#Region "参数"

    Private ReadOnly Property AppFolder() As String
        Get
            ' Trims trailing backslashes and adds one back, so "C:\App" and "C:\App\" both become
            ' "C:\App\".
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c) & "\"
        End Get
    End Property

    Private ReadOnly Property MainProcessName() As String
        Get
            ' The executable name is built from the AppType enum value's name, so the main
            ' program's file must be named exactly after that value.
            Return quameVik.CoreFoundation.Folder.AppType.ToString() & ".exe"
        End Get
    End Property

#End Region

#Region "展示历史"
    Private Sub ShowHistory(Optional ByVal language As String = "")
        ' Reads History.rtf next to the helper executable. When that file is missing nothing is
        ' shown and the call returns silently.
        Dim strPath As String = My.Application.Info.DirectoryPath.TrimEnd("\"c) + "\History.rtf"
        If File.Exists(strPath) = True Then
            Dim newFrm As ReadMeForm = New ReadMeForm
            newFrm.RichTextBox1.LoadFile(strPath)
            ' The form is modal, so Main does not return until the user closes it.
            newFrm.ShowDialog()
        End If
    End Sub

#End Region

#Region "重启同步"
    Private Sub RestartWelmero()
        ' Processes are matched by full file path rather than by name, so only the copy installed
        ' beside this helper is killed.
        Dim appFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, MainProcessName)
        Dim dtNow = Now
        ' Each pass scans all processes. After killing a match it sleeps 100 ms and jumps to
        ' Can_Do_Continue to rescan; the loop ends through Exit Do only once a full scan finds no
        ' match.
        Do While True
            Dim allProcesses As Process() = Process.GetProcesses()
            For Each oneProcess As Process In allProcesses
                Try
                    ' Reading MainModule throws for processes the helper cannot inspect; the empty
                    ' Catch skips those.
                    If oneProcess.MainModule.FileName = appFile Then
                        oneProcess.Kill()
                        System.Threading.Thread.Sleep(100)
                        ' If matches keep appearing for more than 10 seconds, the method returns
                        ' without starting the program again.
                        If Now.Subtract(dtNow).TotalSeconds > 10 Then
                            Return
                        End If
                        GoTo Can_Do_Continue
                    End If
                Catch ex As Exception

                End Try
            Next
            Exit Do
Can_Do_Continue:
        Loop


        ' Reached only after a scan found no running copy. Start failures are ignored.
        Try
            Dim pc As New Process()
            pc.StartInfo.FileName = appFile
            pc.Start()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub OpenWelmero()
        Dim appFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, MainProcessName)

        ' A second argument is treated as a value name for the compatibility layers key. It is
        ' applied only when OSHelper.OverWin7 is true.
        If My.Application.CommandLineArgs.Count > 1 AndAlso
            quameVik.CoreFoundation.OSHelper.OverWin7 Then
            Dim name As String = My.Application.CommandLineArgs(1)
            SetRunInWinXP(name)
        End If

        Try
            ' Pauses half a second before launching the main program.
            quameVik.CoreFoundation.Utility.WaitSeconds(0.5)
            Dim pc As New Process()
            pc.StartInfo.FileName = appFile
            pc.Start()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "在xp模式下运行"
    ''' <summary>
    ''' Adds the WINXPSP3 layer to the compatibility entry named by EXEName. Returns True only when
    ''' it had to write; an entry that already contains WINXPSP3 is left untouched and False is
    ''' returned, as it also is on any error.
    ''' </summary>
    Public Function SetRunInWinXP(ByVal EXEName As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim myReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SoftWare\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", True)
            If myReg Is Nothing Then
                ' Falls back to creating the key under LocalMachine when the per-user key cannot
                ' be opened. That write needs rights the process may lack, in which case the
                ' exception is logged.
                myReg = Registry.LocalMachine.CreateSubKey("SoftWare\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers")
            End If

            ' Concatenating "" turns a missing value (Nothing) into an empty string.
            Dim val As String = myReg.GetValue(EXEName) & ""
            If String.IsNullOrEmpty(val) OrElse val.Contains("WINXPSP3") = False Then
                ' Prepends the layer and keeps any existing flags: "RUNASADMIN" becomes "WINXPSP3
                ' RUNASADMIN". An empty value gives "WINXPSP3 ", which Trim reduces to "WINXPSP3".
                Dim newVal As String = "WINXPSP3 " & val.Trim()
                myReg.SetValue(EXEName, newVal.Trim())
                result = True
            End If

            If myReg IsNot Nothing Then
                myReg.Close()
            End If
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "SetRunInWinXP")
        End Try

        Return result
    End Function
#End Region

#Region "以管理员模式运行"


    Private Sub OperateRunAsAdmin()
        Try
            ' Only the first character of the OS version string is read, so "6.1.7601..." gives 6
            ' and the flags are processed.
            If Val(Microsoft.VisualBasic.Left(My.Computer.Info.OSVersion, 1)) >= 6 Then
                Dim appPath As String = My.Application.Info.DirectoryPath.TrimEnd("\"c)
                Dim appName As String = MainProcessName

                ' Searches only the helper's own top-level folder, using the main executable's
                ' name as the pattern.
                For Each item As String In My.Computer.FileSystem.GetFiles(appPath, FileIO.SearchOption.SearchTopLevelOnly, appName)
                    ' Contains compares exact text across every argument, so unlike the lowered
                    ' first switch, the case of "/clear" matters here.
                    If My.Application.CommandLineArgs.Contains("/clear") Then '清除以管理员权限运行
                        ClearRunAsAdmin(item)
                    Else
                        SetRunAsAdmin(item)
                    End If
                Next
            End If
        Catch exp As Exception

        End Try
    End Sub

#Region "设置以管理员身份运行『写注册表』"
    ''' <summary>
    ''' 设置以管理员身份运行『写注册表』
    ''' </summary>
    ''' <param name="appPath">程序的地址</param>
    ''' <remarks></remarks>
    Private Sub SetRunAsAdmin(ByVal appPath As String)
        ' The value is keyed by the full executable path and set to RUNASADMIN alone. This
        ' replaces any other layers already stored for that path, such as a WINXPSP3 entry.
        If My.Computer.FileSystem.FileExists(appPath) = True Then
            Try
                Dim myReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers")
                myReg.SetValue(appPath, "RUNASADMIN")
                myReg.Close()
            Catch

            End Try
        End If
    End Sub
#End Region

#Region "将app设置为正常运行"
    Private Sub ClearRunAsAdmin(ByVal appPath As String)
        Try
            ' If the key does not exist, myReg is Nothing and the call throws; that case and a
            ' missing value both end in the empty Catch.
            Dim myReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", True)
            myReg.DeleteValue(appPath)
            myReg.Close()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#End Region

#Region "注册插件"
    ''' <summary>
    ''' The order is: both URL protocols, then the IE add-in, then the Mozilla plugin, and finally
    ''' the mobile service is started. Each step catches its own errors, so one failure does not
    ''' stop the later steps.
    ''' </summary>
    Private Sub RegistertbAddin()
        Regester_WelmeroProtocolForWelmero()
        Regester_TbtuiProtocolForWelmero()
        Regestertb_IEAddin()
        Regester_npWelmeroAddin()
        StarttbMobileService()
    End Sub

    Private Sub Regester_WelmeroProtocolForWelmero()
        ' Skipped entirely when IsPanda reports true.
        If quameVik.CoreFoundation.Utility.IsPanda() = True Then Return
        Try
            Dim bNeedAction As Boolean = False
            Dim myReg As Microsoft.Win32.RegistryKey
            Dim mainFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, MainProcessName)
            ' The protocol command is the executable path followed by a quoted %1, through which
            ' Windows passes the clicked URL as the first argument.
            Dim strCommand As String = mainFile & " ""%1"""
            Dim sRegKey As Microsoft.Win32.RegistryKey = Registry.ClassesRoot

            myReg = sRegKey.OpenSubKey("welmero\shell\open\command", False)
            If myReg IsNot Nothing Then
                Dim val As String = myReg.GetValue("") & ""
                Dim valLower As String = val.ToLower()
                ' An exact, case-sensitive match with our own command leaves the registration as
                ' it is.
                If val = strCommand Then
                    bNeedAction = True
                ElseIf valLower.Contains(MainProcessName.ToLower()) OrElse valLower.Contains("tblite.exe") Then
                    If File.Exists(val.Replace(" ""%1""", "")) Then
                        bNeedAction = True
                    End If
                End If
            End If

            ' The flag is True when the current entry should be kept. In any other case, including
            ' a missing key, our own executable is written as the handler.
            If bNeedAction = False Then
                Regester_WelmeroProtocol(mainFile)
            End If

            If myReg IsNot Nothing Then
                myReg.Close()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same check as for the welmero protocol, with three differences: the comparison ignores case,
    ''' only tblite.exe counts as an acceptable other owner, and no IsPanda check is made.
    ''' </summary>
    Private Sub Regester_TbtuiProtocolForWelmero()
        Try
            Dim bNeedAction As Boolean = False
            Dim myReg As Microsoft.Win32.RegistryKey
            Dim mainFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, MainProcessName)
            Dim strCommand As String = mainFile & " ""%1"""
            Dim sRegKey As Microsoft.Win32.RegistryKey = Registry.ClassesRoot
            myReg = sRegKey.OpenSubKey("tbtui\shell\open\command", False)
            If myReg IsNot Nothing Then
                Dim val As String = myReg.GetValue("") & ""
                If val.ToLower() = strCommand.ToLower() Then
                    bNeedAction = True
                ElseIf val.ToLower().Contains("tblite.exe") Then
                    If File.Exists(val.Replace(" ""%1""", "")) Then
                        bNeedAction = True
                    End If
                End If
            End If
            If bNeedAction = False Then
                If myReg IsNot Nothing Then
                    ' The old tbtui tree is removed completely before rewriting, so no subkey that
                    ' Regester_TbtuiProtocol does not write survives.
                    sRegKey.DeleteSubKeyTree("tbtui")
                End If
                Regester_TbtuiProtocol(mainFile)
            End If

            sRegKey.Close()
            If myReg IsNot Nothing Then
                myReg.Close()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Registers the bundled IE add-in through regsvr32, unless a different registered copy is at
    ''' least as new.
    ''' </summary>
    Private Sub Regestertb_IEAddin()
        Try
            Dim addinFile As String = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\Addin\tbIEAddin.dll"
            If File.Exists(addinFile) = False Then
                Return
            End If

            Dim bNeedReg As Boolean = True
            Dim myReg As Microsoft.Win32.RegistryKey
            ' The add-in's type library registration records the DLL currently in use; the default
            ' value under 1.0\0\win32 is that DLL's path.
            myReg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("TypeLib\{51533B31-EB03-44EA-8673-E6531FC6ED4B}", False)
            If myReg IsNot Nothing Then
                Dim sSubReg As Microsoft.Win32.RegistryKey = myReg.OpenSubKey("1.0\0\win32", False)
                If sSubReg IsNot Nothing Then
                    Dim curAddPath As String = sSubReg.GetValue("")
                    If String.IsNullOrEmpty(curAddPath) = False Then
                        If File.Exists(curAddPath) Then
                            ''比较它们的版本号
                            Dim ver1 As String = FileVersionInfo.GetVersionInfo(addinFile).FileVersion.Replace(",", ".")
                            Dim ver2 As String = FileVersionInfo.GetVersionInfo(curAddPath).FileVersion.Replace(",", ".")
                            If addinFile = curAddPath Then
                            ElseIf New Version(ver1) <= New Version(ver2) Then
                                bNeedReg = False
                            End If
                        End If
                    End If

                    sSubReg.Close()
                End If
                myReg.Close()
            End If

            If bNeedReg Then
                ' regsvr32 runs silently (-s) in its own process; this method neither waits for it
                ' nor checks its result.
                Process.Start("regsvr32", "-s """ & addinFile & "")
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the bundled Mozilla plugin DLL exists. The registration under LocalMachine is
    ''' then rewritten unless the flag below gets set.
    ''' </summary>
    Private Sub Regester_npWelmeroAddin()
        Try
            Dim bNeedReg As Boolean = False
            Dim myReg As Microsoft.Win32.RegistryKey
            myReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1", False)
            Dim addinFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Addin\npWelmeroAddin.dll")
            If File.Exists(addinFile) Then
                Dim myVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(addinFile)
                Dim verMineVer As String = myVersionInfo.FileVersion
                If Not myReg Is Nothing Then
                    Dim curVer As String = myReg.GetValue("Version") & ""
                    Dim strPath As String = myReg.GetValue("Path") & ""
                    If strPath.Length > 0 AndAlso File.Exists(strPath) Then
                        ' The flag is set only when the existing key names an existing file and
                        ' VersionCompare.CompareVersion returns something other than the bundled
                        ' file's version. In every other case, including no existing key, the old
                        ' key is deleted and written again.
                        Dim minVer As String = VersionCompare.CompareVersion(verMineVer, curVer)
                        If minVer <> verMineVer Then
                            bNeedReg = True
                        End If
                    End If
                End If

                If bNeedReg = False Then
                    If Not myReg Is Nothing Then
                        ' Removes the old key first, so no value that Regester_MozillaPlugins does
                        ' not write remains.
                        Microsoft.Win32.Registry.LocalMachine.DeleteSubKey("SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1")
                    End If
                    Regester_MozillaPlugins(addinFile)
                End If

                If Not myReg Is Nothing Then
                    myReg.Close()
                End If
            End If
        Catch
        End Try
    End Sub


#Region "注册同步协议"
    ''' <summary>
    ''' Writes the welmero URL protocol under ClassesRoot pointing at strPath. CreateSubKey opens
    ''' keys that already exist, so values are overwritten in place. The IsPanda check is repeated
    ''' because the uninstall path calls this too.
    ''' </summary>
    Private Sub Regester_WelmeroProtocol(ByVal strPath As String)
        Try
            If quameVik.CoreFoundation.Utility.IsPanda() = True Then Return
            Dim strCommand As String = strPath & " ""%1"""
            Dim actionReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("welmero")
            With actionReg
                .SetValue("", "URL:Welmero URL Protocol")
                ' The empty "URL Protocol" value is what marks the key as a URL scheme for
                ' Windows.
                .SetValue("URL Protocol", "")
                ' The executable path doubles as the protocol's icon source.
                .CreateSubKey("DefaultIcon").SetValue("", strPath)
                .CreateSubKey("shell").CreateSubKey("open").CreateSubKey("command").SetValue("", strCommand)
            End With
            If Not actionReg Is Nothing Then
                actionReg.Close()
            End If
        Catch
        End Try
    End Sub
#End Region


#Region "注册tbtui协议"
    ''' <summary>
    ''' Same key layout as Regester_WelmeroProtocol, for the tbtui scheme and without the IsPanda
    ''' check.
    ''' </summary>
    Private Sub Regester_TbtuiProtocol(ByVal strPath As String)
        Try
            Dim strCommand As String = strPath & " ""%1"""
            Dim sRegKey As Microsoft.Win32.RegistryKey = Registry.ClassesRoot
            Dim actionReg As Microsoft.Win32.RegistryKey = sRegKey.CreateSubKey("tbtui")
            With actionReg
                .SetValue("", "URL:tbtui URL Protocol")
                .SetValue("URL Protocol", "")
                .CreateSubKey("DefaultIcon").SetValue("", strPath)
                .CreateSubKey("shell").CreateSubKey("open").CreateSubKey("command").SetValue("", strCommand)
            End With
            If Not actionReg Is Nothing Then
                actionReg.Close()
            End If
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes the plugin's entry under LocalMachine with its path and the DLL's file version.
    ''' Callers use the Path value to decide ownership and the Version value for update checks.
    ''' </summary>
    Private Sub Regester_MozillaPlugins(ByVal strAddinFile As String)
        Try
            If File.Exists(strAddinFile) = False Then
                Return
            End If

            Dim myVersionInfo = Diagnostics.FileVersionInfo.GetVersionInfo(strAddinFile)
            Dim fileVersion As String = myVersionInfo.FileVersion
            Dim myReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1")
            myReg.SetValue("Path", strAddinFile)
            myReg.SetValue("ProductName", "npWelmeroAddin")
            myReg.SetValue("Vendor", "XiaMen Welmero Networks")
            myReg.SetValue("Version", fileVersion)
            myReg.SetValue("Description", "npWelmeroAddin")

            If Not myReg Is Nothing Then
                myReg.Close()
            End If
        Catch
        End Try
    End Sub
#End Region

#Region "卸载插件"
    ''' <summary>
    ''' Looks up an installed tbLite once. Each step then removes only registrations that point at
    ''' this installation and, when tbLite was found, registers tbLite's own files in their place.
    ''' The mobile service is stopped last.
    ''' </summary>
    Private Sub UnRegistertbAddin()
        Dim strTbliteDirectory As String = GetTbliteInstallDirectory()
        UnRegester_WelmeroProtocol(strTbliteDirectory)
        UnRegester_TbtuiProtocolForTblite(strTbliteDirectory)
        UnRegister_IEAddin(strTbliteDirectory)
        UnRegister_MozillaPlugins(strTbliteDirectory)

        KillServer()
    End Sub

    Private Sub UnRegester_WelmeroProtocol(ByVal strTbliteDirectory As String)
        Try
            Dim bNeedAction As Boolean = False
            Dim actionReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("welmero", False)
            If actionReg IsNot Nothing Then
                ' OpenSubKey returns Nothing when the command key is missing, and the resulting
                ' exception is swallowed by the outer Catch.
                Dim val As String = actionReg.OpenSubKey("shell\open\command").GetValue("") & ""
                Dim strMyCommand As String = Path.Combine(My.Application.Info.DirectoryPath, MainProcessName) & " ""%1"""
                ' Only a handler pointing at our own executable is removed, compared without case;
                ' one owned by another program is left.
                If val.ToLower() = strMyCommand.ToLower() Then
                    bNeedAction = True
                    ''不管是否存在有SubKey，都删除所有的
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("welmero\shell\open\command", False)
                    ' Keys are deleted from the deepest one up, because DeleteSubKey refuses to
                    ' remove a key that still has subkeys. Passing False ignores keys that are
                    ' already gone.
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("welmero\shell\open", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("welmero\shell", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("welmero\DefaultIcon", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("welmero", False)
                End If
                actionReg.Close()
            End If

            If bNeedAction AndAlso strTbliteDirectory.Length > 0 Then
                ' The scheme is handed back to tbLite only if our own entry was just removed.
                Regester_WelmeroProtocol(Path.Combine(strTbliteDirectory, "tbLite.exe"))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors UnRegester_WelmeroProtocol for the tbtui scheme, including the hand-back to tbLite.
    ''' </summary>
    Private Sub UnRegester_TbtuiProtocolForTblite(ByVal strTbliteDirectory As String)
        Try
            Dim bNeedAction As Boolean = False
            Dim actionReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("tbtui", False)
            If actionReg IsNot Nothing Then
                Dim val As String = actionReg.OpenSubKey("shell\open\command").GetValue("") & ""
                Dim strMyCommand As String = Path.Combine(My.Application.Info.DirectoryPath, MainProcessName) & " ""%1"""
                If val.ToLower() = strMyCommand.ToLower() Then
                    bNeedAction = True
                    ''不管是否存在有SubKey，都删除所有的
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("tbtui\shell\open\command", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("tbtui\shell\open", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("tbtui\shell", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("tbtui\DefaultIcon", False)
                    Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey("tbtui", False)
                End If
                actionReg.Close()
            End If
            If bNeedAction AndAlso strTbliteDirectory.Length > 0 Then
                Regester_TbtuiProtocol(Path.Combine(strTbliteDirectory, "tbLite.exe"))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Unregisters our IE add-in with regsvr32 -u -s. Then, when tbLite is installed and has its
    ''' own copy, that copy is registered silently so tbLite's add-in takes over.
    ''' </summary>
    Private Sub UnRegister_IEAddin(ByVal strTbliteDirectory As String)
        Try
            Dim addIn As String = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\Addin\tbIEAddin.dll"
            If File.Exists(addIn) Then
                Process.Start("regsvr32", "-u -s """ & addIn & "")
            End If

            If strTbliteDirectory.Length > 0 Then
                Dim olddllPath As String = System.IO.Path.Combine(strTbliteDirectory, "Addin\tbIEAddin.dll")
                If File.Exists(olddllPath) Then
                    Process.Start("regsvr32", "-s """ & olddllPath & "")
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub UnRegister_MozillaPlugins(ByVal strTbliteDirectory As String)
        Try
            Dim bNeedAction As Boolean = False
            Dim actionReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1", False)
            If Not actionReg Is Nothing Then
                ' A key without a Path value makes ToString throw, which ends the method in the
                ' empty Catch.
                Dim val As String = actionReg.GetValue("Path").ToString()
                Dim strAddinFilePath As String = Path.Combine(My.Application.Info.DirectoryPath, "Addin\npWelmeroAddin.dll")
                ' Case-insensitive comparison with our bundled DLL path. Only our own registration
                ' is deleted, and it is replaced with tbLite's plugin when tbLite exists.
                If val.ToLower() = strAddinFilePath.ToLower() Then
                    bNeedAction = True
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKey("SOFTWARE\MozillaPlugins\@welmero.com/welmero,version=0.1", False)
                End If
                actionReg.Close()
            End If

            If bNeedAction AndAlso strTbliteDirectory.Length > 0 Then
                Regester_MozillaPlugins(Path.Combine(strTbliteDirectory, "Addin\npWelmeroAddin.dll"))
            End If
        Catch
        End Try
    End Sub
#End Region

#Region "Checkupdate"
    ''' <summary>
    ''' Argument layout: 0 is the switch, 1 is "/notify" to only notify, 2 is a file that must
    ''' exist, 3 is the product, 4 the current version, 5 the update version. Optional 6 and 7 set
    ''' the update and beta flags when equal to "1". Fewer than six arguments does nothing.
    ''' </summary>
    Private Sub CheckUpdate(ByVal myArg As ReadOnlyCollection(Of String), Optional ByVal isSilent As Boolean = False)
        If myArg.Count < 6 Then Return
        Try
            Dim notifyService As String = myArg(1)
            Dim only_notify As Boolean = False
            If String.Compare(notifyService, "/notify", True) = 0 Then
                only_notify = True
            End If

            Dim notifyFile As String = myArg(2)
            If Not System.IO.File.Exists(notifyFile) Then
                Return
            End If

            Dim product As String = myArg(3)
            Dim strVer As String = myArg(4)
            Dim updateVer As String = myArg(5)
            Dim isUpdate As Boolean = False
            ' Example: "/update /notify C:\n.txt prod 1.0 2.0 1" gives only_notify True, isUpdate
            ' True and include_beta False, since argument 7 is absent.
            If myArg.Count > 6 Then
                isUpdate = myArg(6) = "1"
            End If
            Dim include_beta As Boolean = False
            If myArg.Count > 7 Then
                include_beta = myArg(7) = "1"
            End If

            Dim newFrm As ProcForm = New ProcForm(only_notify, notifyFile, product, strVer, updateVer, isUpdate, include_beta, isSilent)
            ' Modal; for /update, Main returns as soon as the form closes.
            newFrm.ShowDialog()
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "CheckUpdate")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes several DLLs from the helper folder. Each deletion has its own Try, so a locked or
    ''' missing file does not prevent the rest.
    ''' </summary>
    Private Sub Upgrade()
        Dim strFile As String = ""

        Try
            strFile = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\iPhone.dll"
            If System.IO.File.Exists(strFile) Then
                System.IO.File.Delete(strFile)
            End If
        Catch ex As System.Exception
        End Try

        Try
            strFile = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\AppUnion.dll"
            If System.IO.File.Exists(strFile) Then
                System.IO.File.Delete(strFile)
            End If
        Catch ex As System.Exception
        End Try

        Try
            strFile = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\tbComponents.dll"
            If System.IO.File.Exists(strFile) Then
                System.IO.File.Delete(strFile)
            End If
        Catch ex As System.Exception
        End Try

        Try
            strFile = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\CoreUtil.dll"
            If System.IO.File.Exists(strFile) Then
                System.IO.File.Delete(strFile)
            End If
        Catch ex As System.Exception
        End Try

        Try
            strFile = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\CoreMisc.dll"
            If System.IO.File.Exists(strFile) Then
                System.IO.File.Delete(strFile)
            End If
        Catch ex As System.Exception
        End Try
    End Sub
#End Region

#Region "得到Tblite的安装路径"
    ''' <summary>
    ''' Returns tbLite's install folder, or an empty string when tbLite is not registered or
    ''' tbLite.exe is missing. Callers test Length &gt; 0 before using it.
    ''' </summary>
    Private Function GetTbliteInstallDirectory() As String
        Dim strReturn As String = String.Empty
        Dim keyName As String = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\WelmeroLite"
        Try
            Dim keyreg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName, False)
            If keyreg Is Nothing Then
                Return strReturn
            End If

            Dim objValue As Object = keyreg.GetValue("UninstallString")
            If objValue Is Nothing Then
                Return strReturn
            End If

            Dim strValue As String = objValue.ToString()
            If String.IsNullOrEmpty(strValue) = False Then
                Dim tbLitePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(strValue), "tbLite.exe")
                If File.Exists(tbLitePath) = True Then
                    strReturn = Path.GetDirectoryName(tbLitePath)
                End If
            End If
        Catch
        End Try

        Return strReturn
    End Function
#End Region

#Region "锁定到任务栏"
    ''' <summary>
    ''' Pins or unpins the application's shortcut on the taskbar by invoking shell verbs through
    ''' late-bound COM calls on Object-typed variables. Runs only when OSHelper.OverWin7 is true.
    ''' </summary>
    Public Sub LockAppIcon(ByVal blnLock As Boolean)
        Try
            If OSHelper.OverWin7 = False Then Return

            Dim objShellApp As Object = CreateObject("shell.application")
            Dim objFolder = objShellApp.Namespace(25)
            Dim objFolderItem = Nothing

            Dim lnkFile As String = System.IO.Path.Combine(Folder.AppFolder, "Launcher.exe")

            ' Looks for a shortcut whose target is either the main application file or
            ' Launcher.exe in the app folder; the first match is used.
            For Each item As Object In objFolder.Items
                If item.IsLink Then
                    Dim objShellLinkItem = item.GetLink
                    If objShellLinkItem.Path = Folder.AppFile OrElse objShellLinkItem.Path = lnkFile Then
                        objFolderItem = item
                        objShellLinkItem = Nothing
                        Exit For
                    End If
                    objShellLinkItem = Nothing
                End If
            Next

            ' Without such a shortcut there is nothing to act on, and the method returns.
            If objFolderItem Is Nothing Then Return
            For Each item2 As Object In objFolderItem.Verbs
                ' Only verbs whose label carries a K accelerator are considered, and each one is
                ' logged before the decision.
                If item2.Name.ToString.Contains("(&K)") OrElse item2.Name.ToString.ToLower.Contains("&k") Then
                    Common.LogException("taskbar：" & item2.Name.ToString())

                    ' If the label matches the request, the verb is invoked. If the label is the
                    ' opposite action, the loop stops without invoking, since the shortcut is
                    ' already in the requested state. A K-accelerator label with neither text is
                    ' invoked. Every branch exits, so only the first such verb is acted on.
                    If blnLock AndAlso item2.Name.ToString.Contains("锁定到任务栏") Then
                        item2.DoIt()
                        Exit For
                    ElseIf blnLock = False AndAlso item2.Name.ToString.Contains("从任务栏脱离") Then
                        item2.DoIt()
                        Exit For
                    ElseIf item2.Name.ToString.Contains("锁定到任务栏") OrElse item2.Name.ToString.Contains("从任务栏脱离") Then
                        Exit For
                    Else
                        item2.DoIt()
                        Exit For
                    End If
                End If
            Next

            ' Drops the references to the shell objects.
            objFolderItem = Nothing
            objFolder = Nothing
            objShellApp = Nothing
        Catch ex As System.Exception
            Common.LogException(ex.ToString(), "iHelper.LockAppIcon()")
        End Try
    End Sub
#End Region

#Region "tbMobileService"

    ''' <summary>
    ''' First installs a staged service update, then ensures the Run entry and starts the service if
    ''' it is not already running.
    ''' </summary>
    Public Sub StarttbMobileService()
        Try
            ' Nothing is done when Common.IsVshostMode or IsPanda is true.
            If Common.IsVshostMode() OrElse quameVik.CoreFoundation.Utility.IsPanda() Then Return

            Dim strSource As String = Path.Combine(mServicePath, "tbMobileService.exe")
            If File.Exists(strSource) Then
                If File.Exists(mtbMobileServicePath) Then
                    ' A running executable cannot be deleted, so the service is stopped before the
                    ' old file is removed.
                    KillProcess("tbMobileService")

                    Try
                        File.Delete(mtbMobileServicePath)
                    Catch exp As System.Exception
                        Common.LogException(exp.ToString(), "Helper_DeleteFileFailure")
                    End Try
                End If

                Try
                    ' File.Move throws when the destination still exists, so a failed delete above
                    ' also makes the move fail; both failures are logged.
                    File.Move(strSource, mtbMobileServicePath)
                    ' Recursive is False, so the folder is removed only when it is empty;
                    ' otherwise the exception is logged.
                    IO.Directory.Delete(mServicePath, False)
                Catch exp As System.Exception
                    Common.LogException(exp.ToString(), "Helper_MoveFileFailure")
                End Try
            End If

            If ProcessExist("tbMobileService") Then Return ''servie运行中

            ' AutoRun is called before launch, so the start-up entry is written even if starting
            ' fails.
            AutoRun()
            If File.Exists(mtbMobileServicePath) Then
                Dim pc As New Process()
                pc.StartInfo.FileName = mtbMobileServicePath
                pc.Start()
            End If
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "Helper_StarttbMobileService")
        End Try
    End Sub

    ''' <summary>
    ''' Stops the service and removes its start-up entry. Skipped when IsPanda is true.
    ''' </summary>
    Public Sub KillServer()
        If quameVik.CoreFoundation.Utility.IsPanda() = True Then Return
        KillProcess("tbMobileService")
        DeleteAutoRun()
    End Sub

    ''' <summary>
    ''' Makes at most nine passes: i is increased first, so the tenth increment reaches 10 and
    ''' returns. Each pass kills every process with the given name, waiting half a second after
    ''' each, and returns once a pass finds none. Give the name without ".exe", as
    ''' GetProcessesByName expects.
    ''' </summary>
    Private Sub KillProcess(ByVal appName As String)
        Try
            Dim filename As String = Path.GetFileNameWithoutExtension(appName)

            Dim i As Integer = 0
            Do While True
                i = i + 1
                If i >= 10 Then
                    Return
                End If

                Dim allPros As Process() = Process.GetProcessesByName(appName)
                If allPros Is Nothing Then
                    Exit Do
                ElseIf allPros.Length = 0 Then
                    Return
                Else
                    For Each itemValue As Process In allPros
                        Try
                            itemValue.Kill()
                            quameVik.CoreFoundation.Utility.WaitSeconds(0.5)
                        Catch exp As System.Exception
                            Common.LogException(exp.ToString(), "Helper_KillProcess1")
                        End Try
                    Next
                End If
            Loop
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "Helper_KillProcess2")
        End Try
    End Sub

    ''' <summary>
    ''' Starts from True and becomes False when no process with the name exists or the lookup
    ''' throws, so an error reports the process as absent.
    ''' </summary>
    Private Function ProcessExist(ByVal strName As String) As Boolean
        Dim bReturn As Boolean = True
        Dim i As Int32 = 0
        Try
            Dim all As Process() = Process.GetProcessesByName(strName)
            If all Is Nothing OrElse all.Length = 0 Then
                bReturn = False
            End If
        Catch exp As System.Exception
            bReturn = False
            Common.LogException(exp.ToString(), "Helper_ProcessExist")
        End Try

        Return bReturn
    End Function

#Region "设置开机启动"
    ''' <summary>
    ''' Writes the start-up entry only when all three hold: the service file exists,
    ''' Common.IsVshostMode is false, and the current entry is not already ours.
    ''' </summary>
    Private Sub AutoRun()
        Try
            If Not File.Exists(mtbMobileServicePath) Then Return
            If Not Common.IsVshostMode AndAlso (Not CheckAutoRunStatus()) Then
                'Regist Reg to autoRun
                Dim myReg As Microsoft.Win32.RegistryKey
                myReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
                ' The service is launched at logon with the /start argument, and
                ' CheckAutoRunStatus compares against this exact text.
                myReg.SetValue(mStrTitle, mtbMobileServicePath & " /start")
                myReg.Close()
            End If
        Catch ex As Exception
            Common.LogException(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the Run value named mStrTitle equals the service path plus " /start",
    ''' ignoring case. A missing value, or one pointing elsewhere, gives False. CreateSubKey creates
    ''' the Run key if it is absent.
    ''' </summary>
    Private Function CheckAutoRunStatus() As Boolean
        Dim myReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
        Dim myValue As Object = myReg.GetValue(mStrTitle)
        myReg.Close()
        Dim needAction As Boolean = False
        If Not myValue Is Nothing Then
            Dim strValue As String = myValue.ToString()
            If Not String.IsNullOrEmpty(strValue) AndAlso
                String.Equals(strValue, mtbMobileServicePath & " /start", StringComparison.InvariantCultureIgnoreCase) Then
                needAction = True
            End If
        End If
        Return needAction
    End Function

    Private Sub DeleteAutoRun()
        Try
            ' Deletes the entry only when it is ours, so a same-named entry that points elsewhere
            ' is left in place.
            If CheckAutoRunStatus() Then
                Dim myReg As Microsoft.Win32.RegistryKey
                myReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                myReg.DeleteValue(mStrTitle)
                myReg.Close()
            End If
        Catch ex As Exception
            Common.LogException(ex.ToString())
        End Try
    End Sub
#End Region

#End Region

#Region "AppleAction"

    ''' <summary>
    ''' Argument layout: 1 is the error state as an integer, 2 the current account file, 3 the
    ''' parameter file, 4 the output file, 5 the new-user file, 6 the action ID. Fewer than seven
    ''' entries does nothing, and a non-numeric state throws and is logged.
    ''' </summary>
    Private Sub AppleAction(ByVal arg As Object)
        Try
            Dim cArg As ReadOnlyCollection(Of String) = CType(arg, ReadOnlyCollection(Of String))

            If cArg.Count < 7 Then Return

            Dim state As SoftDownloadErrorState = CType(CInt(cArg(1)), SoftDownloadErrorState)
            Dim strCurAppleFile As String = cArg(2)
            Dim strCurParaFile As String = cArg(3)
            Dim strNewAppleFile As String = cArg(4)

            Dim strNewUserFile As String = cArg(5)
            Dim actionID As String = cArg(6)

            Dim curApple As AppleAccountInfo = Nothing
            Dim newApplePara As ActionPara = Nothing
            Dim newUser As quameVik.Update.AccountInfo = Nothing

            ' Each input file is deserialized and then deleted, so each is consumed by a single
            ' run.
            If System.IO.File.Exists(strCurAppleFile) Then
                curApple = Common.Deserialize(Of AppleAccountInfo)(strCurAppleFile)
                System.IO.File.Delete(strCurAppleFile)
            End If

            If System.IO.File.Exists(strCurParaFile) Then
                newApplePara = Common.Deserialize(Of ActionPara)(strCurParaFile)
                System.IO.File.Delete(strCurParaFile)
            End If

            If System.IO.File.Exists(strNewUserFile) Then
                newUser = Common.Deserialize(Of quameVik.Update.AccountInfo)(strNewUserFile)
                System.IO.File.Delete(strNewUserFile)
            End If

            ' Without the current account nothing more is done, even though the other input files
            ' have already been deleted.
            If curApple Is Nothing Then Return
            If Not String.IsNullOrEmpty(curApple.UserAgent) Then
                WininetManager.SetUserAgent(curApple.UserAgent)
            End If

            Dim frmAction As frmAction = Nothing
            ' A state not listed here leaves frmAction as Nothing, and the method returns without
            ' showing any form.
            Select Case state
                Case SoftDownloadErrorState.需要AGREE
                    frmAction = New frmAgree(curApple, newApplePara)
                Case SoftDownloadErrorState.需要ChangeMethodTypeIDTo1
                    frmAction = New frmConvertWizard(curApple, newApplePara)
                Case SoftDownloadErrorState.需要修改地址
                    frmAction = New frmEditAddress(curApple, newApplePara)
                Case SoftDownloadErrorState.需要注册
                    frmAction = New frmRegister(curApple, newUser)
                Case SoftDownloadErrorState.需要激活
                    frmAction = New frmActiveEmail(curApple, newApplePara, actionID)
            End Select

            If frmAction Is Nothing Then Return

            ' Unless Common.IsVshostMode is true, the form is 1x1 and placed far off screen, so
            ' its logic runs modally while nothing visible appears.
            If Common.IsVshostMode() Then
                frmAction.Size = New Size(800, 600)
                frmAction.StartPosition = FormStartPosition.CenterScreen
            Else
                frmAction.Size = New Size(1, 1)
                frmAction.StartPosition = FormStartPosition.Manual
                frmAction.Location = New Point(-1000000, -1000000)
            End If
            frmAction.ShowDialog()

            ' On success the account is written to the output file; for the agree state the form's
            ' BuyParams is stored in AppleMsg first. Without a success, no output file is written.
            If frmAction.Result Then
                If state = SoftDownloadErrorState.需要AGREE Then
                    curApple.AppleMsg = frmAction.BuyParams
                End If

                Common.Serialize(strNewAppleFile, curApple)
            End If
        Catch exp As Exception
            Common.LogException(exp.ToString, "AppleAction")
        End Try
    End Sub

#End Region

#Region "修复红叉"

    ''' <summary>
    ''' Runs DoRepair on a background thread and polls every 0.1 seconds until it ends, which keeps
    ''' the process alive. Unlike /appleaction, the thread's apartment is not set.
    ''' </summary>
    Sub DoRepairThread()
        Dim myThread As New Threading.Thread(AddressOf DoRepair)
        myThread.IsBackground = True
        myThread.Start()

        While True
            quameVik.CoreFoundation.Utility.WaitSeconds(0.1)
            If myThread.ThreadState = System.Threading.ThreadState.Stopped Then
                Exit While
            End If

            If myThread.IsAlive = False Then
                Exit While
            End If
        End While
    End Sub

    Private Sub DoRepair()
        ' Returns unless the ini setting enables the repair and IsErrorPC finds the faulty patch
        ' state.
        If IniClass.GetFixRedCross = False Then Return
        If IsErrorPC() = False Then Return
        Try
            ' Opens a web page in the browser before asking the user.
            Common.OpenExplorer("http://news.example/86668.html")

            Dim msg As String = "检测到您的助手已经出现异常， " & vbCrLf &
                    "是因为安装了微软补丁KB3097877造成的， " & vbCrLf &
                    "助手将尝试帮您下载最新的补丁进行修复，是否进行修复？"
            ' Answering No records a failed prompt and jumps to DoExit. That skips download and
            ' install, but the collected records are still posted.
            If System.Windows.Forms.MessageBox.Show(Nothing, msg, "信息",
                                                    System.Windows.Forms.MessageBoxButtons.YesNo,
                                                    System.Windows.Forms.MessageBoxIcon.Question,
                                                    System.Windows.Forms.MessageBoxDefaultButton.Button1) = DialogResult.No Then
                GetOperateActionInfo(ModelKey.修复红叉弹窗, ActionDataType.弹窗次数, FunctionSucceed.失败)
                GoTo DoExit
            End If

            ' A Yes answer is recorded as a successful prompt.
            GetOperateActionInfo(ModelKey.修复红叉弹窗, ActionDataType.弹窗次数, FunctionSucceed.成功)
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "Helper_DoRepairShowError")
        End Try

        Try
            ' An unknown OS type or bitness yields an empty name.
            Dim strName As String = MakeDownloadUrlName()
            Dim strUrl As String = String.Format("https://patch.example/Patch/{0}", strName)
            Common.LogException("<<生成的下载地址：" & strUrl)

            Dim strParent As String = System.IO.Path.Combine(Folder.DownloadFolder, "Patch")
            ' Downloads to a .tmp file and renames it only after success, so the final name
            ' appears only for completed downloads. An existing final file is reused without
            ' downloading again.
            Dim strTmpfile As String = System.IO.Path.Combine(strParent, strName & ".tmp")
            Dim strFile As String = System.IO.Path.Combine(strParent, strName)

            ' Makes sure the download folder exists before writing to it.
            Folder.CheckFolder(strParent)

            Common.LogException("<<下载的路径：" & strFile)

            Common.LogException("<<开始下载：" & strFile)
            If System.IO.File.Exists(strFile) = False Then
                If Utility.DownLoadFile(strUrl, strTmpfile, 60, Nothing) Then
                    If System.IO.File.Exists(strFile) Then
                        Try
                            System.IO.File.Delete(strFile)
                        Catch
                        End Try
                    End If
                    System.IO.File.Move(strTmpfile, strFile)
                End If
            End If

            ' If no file exists after the download attempt, a failed download is recorded instead
            ' of installing.
            If System.IO.File.Exists(strFile) Then
                GetOperateActionInfo(ModelKey.修复红叉弹窗, ActionDataType.成功下载KB3097877, FunctionSucceed.成功)
                Common.LogException("<<开始安装：" & strFile)
                ' Posts the records gathered so far, so they are sent before the installer and any
                ' restart.
                PostProtobuf()

                Dim pro = System.Diagnostics.Process.Start(strFile)
                ' Blocks until the installer process exits.
                pro.WaitForExit()

                Common.LogException("<<判断补丁KB3097877是否安装：")
                ' Rechecks the same condition. If it still holds, the install is counted as failed
                ' and Exit Try skips the restart prompt.
                If IsErrorPC() Then
                    Common.LogException("<<判断补丁KB3097877是否安装：无")
                    GetOperateActionInfo(ModelKey.修复红叉弹窗, ActionDataType.成功安装KB3097877, FunctionSucceed.失败)
                    Exit Try
                End If

                GetOperateActionInfo(ModelKey.修复红叉弹窗, ActionDataType.成功安装KB3097877, FunctionSucceed.成功)

                Common.LogException("<<判断补丁KB3097877是否安装：有，提示重启电脑")
                If System.Windows.Forms.MessageBox.Show("补丁已经安装成功，需要重启电脑才能生效，是否立即重启？", "提示",
                                                        System.Windows.Forms.MessageBoxButtons.YesNo,
                                                        System.Windows.Forms.MessageBoxIcon.Question,
                                                        System.Windows.Forms.MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    Common.LogException("<<尝试重启电脑")
                    Dim proInfo As ProcessStartInfo = New ProcessStartInfo()
                    proInfo.FileName = "shutdown.exe"
                    ' Restarts Windows after one second.
                    proInfo.Arguments = "-r -t 1"
                    System.Diagnostics.Process.Start(proInfo)

                    GetOperateActionInfo(ModelKey.提示重启电脑, ActionDataType.点击立即重启, FunctionSucceed.成功)
                Else
                    GetOperateActionInfo(ModelKey.提示重启电脑, ActionDataType.点击立即重启, FunctionSucceed.失败)
                End If
            Else
                GetOperateActionInfo(ModelKey.修复红叉弹窗, ActionDataType.成功下载KB3097877, FunctionSucceed.失败)
            End If
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "Helper_DoRepair")
        End Try

' Reached both by normal completion and by the No answer, and posts whatever records remain.
DoExit:
        PostProtobuf()
    End Sub

    Private Sub PostProtobuf()
        Try
            ActionCollectDB.GetInstance(ActionCollectType.Helper).SendDataToServer(0, True, My.Application.Info.Version.ToString(4))
            ActionCollectDB.GetInstance(ActionCollectType.Helper).SaveDataTable()
        Catch exp As Exception
            Common.LogException(exp.ToString(), "Helper_OperatePost")
        End Try
    End Sub

#Region "生成下载的名称"
    ''' <summary>
    ''' Builds the installer file name from the OS type and bitness: OSType.win81 with "x64" gives
    ''' "tb-Windows8.1-KB3097877-x64.msu". Any other OS type returns an empty string.
    ''' </summary>
    Private Function MakeDownloadUrlName() As String
        Common.LogException("<<开始根据操作系统生成下载链接")
        Dim template = "tb-Windows{0}-KB3097877-{1}.msu"
        Dim strOS As String = ""
        Dim osType = quameVik.CoreFoundation.OSHelper.OSType
        Common.LogException("<<生成的操作系统类型：" & osType.ToString())

        ' Maps win7 to "6.0", win17 to "6.1", win8 to "8-RT" and win81 to "8.1"; other values
        ' leave strOS empty.
        If osType = quameVik.CoreFoundation.OSType.win7 Then
            strOS = "6.0"
        ElseIf osType = quameVik.CoreFoundation.OSType.win17 Then
            strOS = "6.1"
        ElseIf osType = quameVik.CoreFoundation.OSType.win8 Then
            strOS = "8-RT"
        ElseIf osType = quameVik.CoreFoundation.OSType.win81 Then
            strOS = "8.1"
        End If

        If strOS.Length = 0 Then Return String.Empty

        Dim strBit = GetOSBit()
        Common.LogException("<<生成的操作系统位数：" & strBit)
        If strBit.Length = 0 Then Return String.Empty

        template = String.Format(template, strOS, strBit)

        Return template
    End Function

    ''' <summary>
    ''' Starts from "x64", so an empty WMI result keeps that default. Each Win32_ComputerSystem
    ''' entry overwrites it by the start of SystemType: "x64-based PC" gives "x64", and "X86-based
    ''' PC" gives "ia32". A failure while enumerating returns an empty string.
    ''' </summary>
    Private Function GetOSBit() As String
        Dim strReturn As String = "x64"
        Dim oMs As ManagementClass = New ManagementClass("Win32_ComputerSystem")
        Dim moc As ManagementObjectCollection = oMs.GetInstances()

        Try
            For Each mo As ManagementObject In moc
                Try
                    Dim tyStr As String = mo("SystemType").ToString()

                    If (tyStr.ToLower().StartsWith("x64")) Then
                        strReturn = "x64"
                    ElseIf (tyStr.ToLower().StartsWith("x32")) Then
                        strReturn = "x32"
                    Else
                        strReturn = "ia32"
                    End If
                Catch Exp As Exception
                End Try
            Next
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "GetOSBit")
            strReturn = ""
        End Try

        moc = Nothing
        oMs = Nothing

        Return strReturn
    End Function

#End Region

    ''' <summary>
    ''' Queries Win32_QuickFixEngineering and returns True on the first entry whose HotFixID equals
    ''' strKey, ignoring case. Properties with no name or value are skipped, and errors are logged
    ''' with False returned.
    ''' </summary>
    Private Function CheckPatchExist(ByVal strKey As String) As Boolean
        Dim bFind As Boolean = False
        Try
            Dim oMs As System.Management.ManagementObjectSearcher

            oMs = New ManagementObjectSearcher("Select * from Win32_QuickFixEngineering")
            If (oMs Is Nothing) Then
                Return bFind
            End If

            Dim mboList As ManagementObjectCollection = oMs.Get()
            For Each Mo As ManagementObject In mboList
                If Mo Is Nothing Then
                    Continue For
                End If
                For Each Data As System.Management.PropertyData In Mo.Properties
                    Dim strpName As String
                    Dim strv As String
                    If (Data.Name Is Nothing) Then
                        Continue For
                    End If
                    If (Data.Value Is Nothing) Then
                        Continue For
                    End If
                    strpName = Data.Name
                    strv = Data.Value.ToString
                    If (String.Compare(strpName, "HotFixID", True) = 0) Then
                        If (String.Compare(strv, strKey, True) = 0) Then
                            bFind = True
                            Return bFind
                        End If
                    End If
                Next
            Next
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "CheckPatchExist")
        End Try
        Return bFind
    End Function

#End Region

#Region "获取运营的action信息"

    ''' <summary>
    ''' Builds one action record from fixed placeholder fields, the enum codes of model and
    ''' dataType, and the current time. It is stored as a one-element JSON array row in the Helper
    ''' collection, which PostProtobuf sends later.
    ''' </summary>
    Private Sub GetOperateActionInfo(ByVal model As ModelKey, ByVal dataType As ActionDataType,
                                     Optional ByVal Succeed As FunctionSucceed = 0, Optional ByVal errMsg As String = "")
        Dim oneAction As OperateActionInfo = New OperateActionInfo()
        Try
            oneAction.fromtype = "0"
            oneAction.deviceid = "0"
            oneAction.sourceModel = "0"
            oneAction.model = CInt(model).ToString()
            oneAction.dataType = CInt(dataType).ToString()
            oneAction.operateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            oneAction.PhoneNumberDes = ""
            oneAction.SerialNumber = ""
            oneAction.modelIndex = "0"
            oneAction.businessId = "0"
            oneAction.userId = "0"
            oneAction.searchKey = ""
            oneAction.devicemodel = ""
            oneAction.osversion = ""
            Dim strSucceed As String = "0"
            ' 成功 maps to "1" and 失败 to "2"; the default 0 or any other value gives "0".
            Select Case Succeed
                Case FunctionSucceed.成功
                    strSucceed = "1"
                Case FunctionSucceed.失败
                    strSucceed = "2"
            End Select
            oneAction.succeed = strSucceed
            ' A blank message is replaced by a single space, the same value memo receives.
            If errMsg.Trim().Length = 0 Then
                errMsg = " "
            End If
            oneAction.errormessage = errMsg
            oneAction.memo = " "
        Catch exp As Exception
            Common.LogException(exp.ToString(), "Helper_GetOperateActionInfo")
        End Try

        ' Runs even if filling the record threw, so a partly filled record can still be stored.
        Try
            Dim jsonObject As JsonObject = ActionCollectProtobuf.GetJsonObject(oneAction)
            Dim jsonArray As JsonArray = New JsonArray()
            jsonArray.Add(jsonObject)
            Dim strValue As String = ActionCollectProtobuf.GetJsonString(jsonArray)
            Common.LogTest("Helper:" & strValue)
            ActionCollectDB.GetInstance(ActionCollectType.Helper).AddRow(strValue)
        Catch exp As Exception
            Common.LogException(exp.ToString(), "Helper_GetOperateActionInfoJson")
        End Try
    End Sub

#End Region

    Private Function IsErrorPC() As Boolean
        Dim bReturn As Boolean = False
        Dim bPack = CheckPatchExist("KB3097877")
        If bPack = False Then Return bReturn

        Dim strPackages = GetWinPackagesPath()
        If strPackages.Length = 0 Then Return bReturn

        Common.LogException("<<CheckIsErrorPC：" & strPackages)

        Dim bNoCheck As Boolean = False
        Dim bCheck As Boolean = False
        Try
            If IO.Directory.Exists(strPackages) = False Then Return bReturn

            ' Example: a folder holding only a ...6.1.1.1.cat match returns True; adding a
            ' ...6.1.1.2.cat match makes it False.
            Dim all = IO.Directory.GetFiles(strPackages, "*KB3097877*6.1.1*.cat")
            If all Is Nothing OrElse all.Length = 0 Then Return bReturn

            For Each item As String In all
                If item.Contains("6.1.1.1") Then
                    bNoCheck = True
                End If
                If item.Contains("6.1.1.2") Then
                    bCheck = True
                End If
            Next

            If bNoCheck = True AndAlso bCheck = False Then
                bReturn = True
            End If
        Catch exp As System.Exception
            Common.LogException(exp.ToString(), "Helper_IsErrorPC")
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Takes the parent of the system directory and appends servicing\Packages, so
    ''' "C:\Windows\System32" gives "C:\Windows\servicing\Packages". On failure an empty string is
    ''' returned, which IsErrorPC treats as not faulty.
    ''' </summary>
    Private Function GetWinPackagesPath() As String
        Dim strPackages As String = ""
        Try
            Dim strSystem As String = Environment.SystemDirectory
            strPackages = System.IO.Path.GetDirectoryName(strSystem)
            strPackages = System.IO.Path.Combine(strPackages, "servicing\Packages")
        Catch exp As Exception
            Common.LogException(exp.ToString(), "Helper_GetWinPackagesPath")
        End Try
        Return strPackages
    End Function

End Module
