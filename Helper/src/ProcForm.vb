Imports System.IO
Imports quameVik.CoreFoundation
Imports quameVik.Components
Imports System.Text
Imports System.Threading
Imports quameVik.Android
Imports quameVik.Core

''' <summary>
''' Hidden helper form that checks for updates in the background. On show it quits if another
''' instance is already running. Otherwise it downloads the update descriptor on a worker thread
''' and, when a newer version is reported, hands the parsed data to LiveUpdateForm; every other
''' outcome ends the process.
''' </summary>
Public Class ProcForm
    Inherits tbBaseGuiForm

    ''' <summary>
    ''' Version, download URL and change log text are filled in by the worker from the update
    ''' descriptor. An empty version or URL after the check means there is no newer version.
    ''' </summary>
    Private _strVersion As String = ""
    Private _strUrl As String = ""
    Private _strHistory As String = ""
    Private _blnShowNotify As Boolean = False
    Private _strMainExeFile As String = ""
    Private _strAppName As String = ""
    ''' <summary>
    ''' Archive checksum, set only by the airdroid-format branch and passed on to LiveUpdateForm.
    ''' </summary>
    Private _strZipMD5 As String = String.Empty
    Private _intVersionNumber As Integer = 0
    Private _UrlUpdate As String = String.Empty
    Private _UrlUpdateLog As String = String.Empty
    ''' <summary>
    ''' App name plus the localized update-button string. It is used as a window title to recognise
    ''' and re-activate an update window that is already open.
    ''' </summary>
    Private _FormLiveUpdateText As String
    Private _isUpdateForX64 As Boolean = False	'是否更新为64位的
    Private _AutoUpdate As Boolean = False
    ''' <summary>
    ''' In silent mode the tray icon stays hidden and the update form is created but never shown.
    ''' </summary>
    Private _isSilent As Boolean = False
    ''' <summary>
    ''' Set by the worker and read on completion. True means no network, an empty reply or an
    ''' exception, and the app then exits without telling the user.
    ''' </summary>
    Private _blnCheckFailed As Boolean = False   '检查更新失败

    <Runtime.InteropServices.DllImport("user32.dll")> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, _
                ByVal wMsg As Int32, _
                ByVal wParam As Int32, _
                ByVal lParam As Int32) As Int32
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, ExactSpelling:=True)> _
    Public Shared Function GetForegroundWindow() As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")> _
    Public Shared Function SetActiveWindow(ByVal hWnd As System.IntPtr) As System.IntPtr
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")> _
    Public Shared Function SetForegroundWindow(ByVal hWnd As System.IntPtr) As System.IntPtr
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")> _
    Public Shared Function ShowWindow(ByVal hWnd As System.IntPtr, ByVal nCmdShow As Integer) As System.IntPtr
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")> _
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As System.IntPtr
    End Function

    Public Sub New(ByVal ShowNotify As Boolean, ByVal strMainExeFile As String, ByVal strAppName As String, _
                   ByVal strUrlUpdate As String, ByVal strUrlUpdateLog As String, ByVal isUpdateForX64 As Boolean, ByVal blnAutoUpdate As Boolean, ByVal isSilent As Boolean)
        InitializeComponent()
        ' A 1x1 size keeps the form practically invisible while it only hosts the tray icon and
        ' the worker.
        Me.Size = New Size(1, 1)

        'Localization
        Dim culture As Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        ' The language stored in the config INI wins over the system culture. An unknown culture
        ' name throws, the exception is swallowed, and the current culture stays in use.
        Dim curLang As String = Me.GetLanguageFromIni()
        If curLang.Length > 0 Then
            Try
                culture = New System.Globalization.CultureInfo(curLang)
            Catch Ex As Exception

            End Try
        End If
        Me.Language = LanguageInterface.Instance(culture)
        quameVik.CoreFoundation.Common.CultureName = Me.Language.CurrentLanguage.LangName

        Me.mNotifyIcon.Icon = My.Resources.update
        Me._blnShowNotify = ShowNotify
        Me._strMainExeFile = strMainExeFile
        Me._strAppName = strAppName
        Me._UrlUpdate = strUrlUpdate
        Me._UrlUpdateLog = strUrlUpdateLog
        Me._isUpdateForX64 = isUpdateForX64
        Me._AutoUpdate = blnAutoUpdate

        '采用路径名作为窗体标题
        Dim ExeFile As String = Path.GetFileName(Me._strMainExeFile)
        ' This title, derived from the main exe name, is what CheckProcessExist compares other
        ' processes' window titles against.
        Me.Text = ExeFile + "CheckUpdate"

        Me._FormLiveUpdateText = Me._strAppName + Me.Language.GetString("App.Button.Update")
        Me._isSilent = isSilent
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)

        ' Checking starts only once the form is shown, so its window and title exist when sibling
        ' processes are compared.
        Me.StartToCheckUpdate()

    End Sub

    Protected Overrides Sub BeforeFormClose(ByRef pblnCancelClose As Boolean)
        MyBase.BeforeFormClose(pblnCancelClose)
        ' There is nothing to clean up if the close was already vetoed.
        If pblnCancelClose Then
            Exit Sub
        End If

        Try
            If Me.bgwCheckUpdate.IsBusy Then
                ' Requests cancellation of a check that is still running. Errors here are ignored
                ' so that closing always proceeds.
                Me.bgwCheckUpdate.CancelAsync()
            End If
        Catch

        End Try
    End Sub

    Public Sub StartToCheckUpdate()

        Dim strExeFile As String = Path.GetFileName(Application.ExecutablePath)
        Dim AppProcessFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strExeFile)
        ' The running process normally matches itself, because its window carries the same title.
        ' A count of 2 or more therefore means another copy is already checking or showing its
        ' update window; that copy has just been brought to the front, and this one quits.
        Dim intCount As Integer = Me.CheckProcessExist(AppProcessFile)
        If intCount >= 2 Then
            Me.AppExit()
            Exit Sub
        End If


        ' Silent mode overrides ShowNotify for the tray icon's visibility.
        If Me._isSilent Then
            Me.mNotifyIcon.Visible = False
        Else
            Me.mNotifyIcon.Visible = Me._blnShowNotify
        End If
        
        Me.ShowTip(Me.Language.GetString("Main.Message.CheckingUpgrade"))
        ' Work continues in bgwCheckUpdate_DoWork on a pool thread, then in
        ' bgwCheckUpdate_RunWorkerCompleted back on the UI thread.
        Me.bgwCheckUpdate.RunWorkerAsync()
    End Sub
    Private Sub bgwCheckUpdate_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwCheckUpdate.DoWork
        Try
            If My.Computer.Network.IsAvailable = False Then
                Me._blnCheckFailed = True
                Exit Sub
            End If
            Dim strUpdateInfo As String = Utility.GetContentStringFromUrl(Me._UrlUpdate, Encoding.UTF8, 15000)
            ' A non-empty reply that does not start with "1=" leaves the version empty and the
            ' failure flag false, which the completion handler reports as already up to date.
            Me._blnCheckFailed = String.IsNullOrEmpty(strUpdateInfo)
            If strUpdateInfo.StartsWith("1=") Then

                ' Apps whose name contains "airdroid" use a '='-separated descriptor of at least
                ' six parts: part 1 is the version, 2 the package URL, 3 a change-log URL fetched
                ' here, and 4 the archive checksum. Fewer parts leave the version empty.
                If Me._strAppName.ToLower().Contains(("airdroid")) Then
                    Dim ary() As String = strUpdateInfo.Split("="c)
                    If ary.Length >= 6 Then
                        Me._strVersion = ary(1)
                        Me._strUrl = ary(2)
                        Me._strHistory = quameVik.CoreFoundation.Utility.GetContentStringFromUrl(ary(3), Encoding.UTF8, 30000)
                        Me._strZipMD5 = ary(4)
                    End If

                Else
                    ' Other apps use a fixed layout: the 7 characters after "1=" (indexes 2 to 8)
                    ' are the version, index 9 is skipped, and the rest from index 10 is the
                    ' package URL. A reply shorter than 10 characters throws and is logged as a
                    ' failed check.
                    Me._strVersion = strUpdateInfo.Substring(2, 7)
                    Me._strUrl = strUpdateInfo.Substring(10)
                    Me._strHistory = quameVik.CoreFoundation.Utility.GetContentStringFromUrl(Me._UrlUpdateLog, Encoding.UTF8, 30000)
                End If
            End If


        Catch ex As Exception
            ' Any exception, including one from a null reply, counts as a failed check.
            Me._blnCheckFailed = True
            Common.LogException(ex.ToString())
        End Try
    End Sub
    Private Sub bgwCheckUpdate_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwCheckUpdate.RunWorkerCompleted
        If Me._blnCheckFailed Then
            '检查失败，不提示已是最新版本
            Me.AppExit()
            Exit Sub
        End If
        If String.IsNullOrEmpty(Me._strVersion) OrElse String.IsNullOrEmpty(Me._strUrl) Then
            '没有新版本
            Me.ShowTip(String.Format(Me.Language.GetString("Main.Message.UpdatedNewVersion"), Me._strAppName))
            ' Main programs whose path contains these markers are told the result, and only when
            ' they are already running, by launching the main exe again with the "tbNoNewVersion:"
            ' argument.
            If Me._strMainExeFile.Contains("ZJHelper") OrElse Me._strMainExeFile.ToLower().Contains("welmero") Then
                If File.Exists(Me._strMainExeFile) Then
                    '发送Proc--》Main消息，提示没有新版本了
                    Dim strCmdLine As String = "tbNoNewVersion:"
                    If Me.CheckMainProcessExist() Then
                        Process.Start(Me._strMainExeFile, strCmdLine)
                    End If
                End If
            End If
            Me.AppExit()
        Else
            ' The app type and current version are read back from the update URL's query string
            ' and forwarded to LiveUpdateForm.
            Dim AppType As String = Utility.GetParamValueFromQuery("type", Me._UrlUpdate)
            Dim currentVer As String = Utility.GetParamValueFromQuery("v", Me._UrlUpdate)
            ' A URL containing "betaupgrade" or "beta=1", in any letter case, marks a beta
            ' upgrade. IIf yields 1 or 0, which converts to True or False.
            Dim BetaUpgrade As Boolean = IIf(Me._UrlUpdate.ToLower().Contains("betaupgrade") OrElse Me._UrlUpdate.ToLower().Contains("beta=1"), 1, 0)
            If quameVik.CoreFoundation.Folder.AppType = RunType.Android Then
                Me.mNotifyIcon.Visible = False
            End If
            Dim form As New LiveUpdateForm(Me.Language, Me._strVersion, Me._strUrl, Me._strHistory, Me._strMainExeFile, Me._strAppName, AppType, currentVer, Me._isUpdateForX64, Me._strZipMD5, BetaUpgrade, Me._isSilent)
            ' Setting TopMost and clearing it at once raises the form above other windows without
            ' keeping it pinned there.
            form.TopMost = True
            form.TopMost = False
            ' This branch does not call AppExit, so the process stays alive for the update form,
            ' even in silent mode when the form is not shown.
            If Me._isSilent = False Then
                form.Show()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Counts processes with the given file name (without extension, case-insensitive) that either
    ''' have no main window or whose main window title equals this form's title or the update-window
    ''' title. Each match is activated. Per-process errors are logged and that process is skipped.
    ''' </summary>
    Private Function CheckProcessExist(ByVal processFile As String) As Integer
        Dim intCount As Integer = 0
        Try
            Dim ExeFile As String = Path.GetFileNameWithoutExtension(processFile)

            Dim oneProcess As Process
            Dim AllProcess() As Process = Process.GetProcesses()
            For Each oneProcess In AllProcess
                Try
                    If String.Compare(oneProcess.ProcessName, ExeFile, True) <> 0 Then
                        Continue For
                    End If

                    If oneProcess.MainWindowHandle = IntPtr.Zero OrElse String.Compare(oneProcess.MainWindowTitle, Me.Text, True) = 0 OrElse _
                        (String.Compare(oneProcess.MainWindowTitle, Me._FormLiveUpdateText, True) = 0) Then
                        intCount += 1
                        Me.ActiveApp(oneProcess)
                    End If

                Catch ex As Exception
                    Common.LogException(ex.ToString(), "CheckProcessExist1")
                End Try

            Next
        Catch ex As Exception
            Common.LogException(ex.ToString(), "CheckProcessExist2")
        End Try
        Return intCount
    End Function

    ''' <summary>
    ''' Returns true as soon as any process name matches the main exe's file name without extension,
    ''' compared case-insensitively. Errors leave the result false.
    ''' </summary>
    Private Function CheckMainProcessExist() As Boolean
        Dim blnProcessExist As Boolean = False
        Try
            Dim MainExeFile As String = Path.GetFileNameWithoutExtension(Me._strMainExeFile)
            Dim oneProcess As Process
            Dim Procs() As Process = Process.GetProcesses()
            For Each oneProcess In Procs
                If String.Compare(oneProcess.ProcessName, MainExeFile, True) = 0 Then
                    blnProcessExist = True
                    Exit For
                End If
            Next
        Catch

        End Try
        Return blnProcessExist
    End Function
    ''' <summary>
    ''' Closing the form and then exiting the message loop ends the process even if other forms are
    ''' open.
    ''' </summary>
    Private Sub AppExit()
        Try
            Me.Close()
            System.Windows.Forms.Application.Exit()

        Catch ex As Exception
            Common.LogException(ex.ToString(), "AppExit")
        End Try
    End Sub
    Public Sub ShowTip(ByVal strText As String)
        Me.ShowTip(strText, 3)
    End Sub
    ''' <summary>
    ''' Does nothing unless notifications were requested and the text is non-empty. timeOut is in
    ''' seconds, so 3 gives 3000 ms, and zero or a negative value falls back to 2000 ms.
    ''' </summary>
    Public Sub ShowTip(ByVal strText As String, ByVal timeOut As Integer)
        Try
            If Me._blnShowNotify = False Then Exit Sub
            If String.IsNullOrEmpty(strText) Then Exit Sub
            With Me.mNotifyIcon
                .BalloonTipIcon = ToolTipIcon.None
                .BalloonTipText = strText
                .ShowBalloonTip(CInt(IIf(timeOut > 0, timeOut * 1000, 2000)))
            End With
        Catch ex As Exception
        End Try

    End Sub

    Private Function GetLanguageFromIni() As String
        ' Reads the Language key of the Setting section from the configuration INI. An empty
        ' result keeps the system culture.
        Return IniClass.GetIniSectionKey("Setting", "Language", Folder.ConfigIniFile)
    End Function

    ''' <summary>
    ''' Uses the process's main window, or, if it has none, the window titled with the update-window
    ''' text. When neither is found nothing happens.
    ''' </summary>
    Private Sub ActiveApp(ByVal process As Process)
        Try
            Dim hswnd As IntPtr = process.MainWindowHandle
            If hswnd = IntPtr.Zero Then
                hswnd = FindWindow(Nothing, Me._FormLiveUpdateText)
            End If
            If hswnd = IntPtr.Zero Then Exit Sub
            ' Shows the window, then makes it active and foreground so the user sees the instance
            ' that is already running.
            ShowWindow(hswnd, 9)
            SetActiveWindow(hswnd)
            SetForegroundWindow(hswnd)
        Catch ex As Exception
            Common.LogException(ex.ToString(), "SetActiveWindow")
        End Try
    End Sub

End Class
