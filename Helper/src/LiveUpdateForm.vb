Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports quameVik.CoreFoundation
Imports quameVik.Components
Imports mBox = quameVik.Components.MessageBoxEx
Imports System.Diagnostics

''' <summary>
''' Holds the URL, file paths and version settings that the background worker and the completion
''' handler both read.
''' </summary>
Public Class LiveUpdateForm
    Inherits tbBaseGuiForm

    ''' <summary>
    ''' Download URL. For the dorrimex app type the constructor appends a random query token to it.
    ''' </summary>
    Private _strUrl As String = ""
    ''' <summary>
    ''' Temp folder that Upgrade.dat is extracted into. DoWork sets it and deletes it at the start
    ''' of each run; it is named airUpgrade for dorrimex and tbUpgrade otherwise.
    ''' </summary>
    Private _strUpdateFolder As String = ""
    ''' <summary>
    ''' Full path of Upgrade.dat beside the main exe. It is set in DoWork, and the completion
    ''' handler checks whether it exists to decide between success and failure.
    ''' </summary>
    Private _strUpdateFile As String = ""
    Private _strUpdateVersion As String = ""
    ''' <summary>
    ''' True when the user closed the form instead of choosing to update. When it is set and the
    ''' form is hidden, the completion handler leaves the finished file for a later run.
    ''' </summary>
    Private _blnDownloadSilently As Boolean = False
    Private _strMainExeFile As String = ""
    Private _strAppName As String = ""
    ''' <summary>
    ''' Lets OnFormClosing tell a real exit from a user close. While it is False, a close is
    ''' cancelled and turned into a hidden background download.
    ''' </summary>
    Private _AppExit As Boolean = False
    Private _CurrentVersionType As String = ""
    Private _strOldVersion As String = String.Empty
    ''' <summary>
    ''' Page opened by ShowUpdateFailed for the dorrimex app type. The constructor swaps it for a
    ''' beta page when isBeta is set.
    ''' </summary>
    Private _strGarroVikUpdate As String = "https://www.app-download.example/get.html"
    Private _isUpdateForX64 As Boolean = False
    ''' <summary>
    ''' Expected hex digest of the download. When it is empty, DoWork skips the hash check entirely.
    ''' </summary>
    Private _strZipMD5 As String = String.Empty

    ''' <summary>
    ''' With isSilent set, the download starts at once while the form still shows the button view,
    ''' because SetView(False) has already run.
    ''' </summary>
    Public Sub New(lang As CoreFoundation.LanguageInterface, strVersion As String, strUrl As String, strHistory As String, strMainExeFile As String, strAppName As String, strCurrentVersionType As String, strOldVersion As String, isUpdateForX64 As Boolean, strZipMD5 As String, isBeta As Boolean, isSilent As Boolean)
        MyBase.New()
        InitializeComponent()

        Me.Language = lang
        Me.Icon = My.Resources.update
        Me.tbGuiBackground = My.Resources.frm_bg_blank
        Me.tbSplit = "10,33,10,33"
        Me.BackColor = Color.FromArgb(233, 237, 243)
        Me.FilletRadius = 5
        Me.AutoSetFont = False
        Me.TopMost = True

        Me._strUpdateVersion = strVersion
        Me._strUrl = strUrl
        ''(*^__^*) 嘻嘻，tbzs加标识符可以全部下载，不减去下载缓存的文件大小，会扰乱数据的
        If Folder.AppType = RunType.dorrimex Then
            ' Adds a 32-digit token in Guid "N" format so every request has a unique URL. For
            ' example, ".../a.zip" becomes ".../a.zip?_" plus 32 hex digits, and an existing query
            ' gets "&_" plus the token instead.
            If _strUrl.Contains("?") Then
                _strUrl = strUrl & "&_" + Guid.NewGuid().ToString("N")
            Else
                _strUrl = strUrl & "?_" + Guid.NewGuid().ToString("N")
            End If
        End If
        Me._strMainExeFile = strMainExeFile
        Me._strAppName = strAppName
        Me._CurrentVersionType = strCurrentVersionType
        Me._strOldVersion = strOldVersion
        Me._isUpdateForX64 = isUpdateForX64
        Me._strZipMD5 = strZipMD5
        Me.rtfHistory.Text = strHistory
        ' The beta page is only used when the app type is also dorrimex.
        If isBeta AndAlso Folder.AppType = RunType.dorrimex Then
            Me._strGarroVikUpdate = "https://www.app-download.example/beta/"
        End If

        Me.SetView(False)
        ' Fonts are replaced only when VerIs30 returns True. Any exception while doing so is
        ' swallowed, so the form keeps its default fonts.
        Try
            If Common.VerIs30() Then
                Me.Font = Common.CreateFont("微软雅黑", 9, FontStyle.Regular)
                lblTitle.Font = Me.Font
                lblInfo.Font = Me.Font
                rtfHistory.Font = Me.Font
                btnDownload.Font = Me.Font
                btnCancel.Font = Me.Font
            End If
        Catch ex As Exception
        End Try
        If isSilent Then
            Me.StartToCheckUpdate()
        End If
    End Sub

    Protected Overrides Sub SetInterface()
        MyBase.SetInterface()

        Me.btnCancel.tbText = Me.Language.GetString("Main.Upgrade.Button.UpgradeLater")
        Me.btnDownload.tbText = Me.Language.GetString("Main.Upgrade.Button.UpgradeAtOnce")
        Me.Text = Me._strAppName & Me.Language.GetString("App.Button.Update")
        lblTitle.Text = Me._strAppName & " " & Me.Language.GetString("Main.Upgrade.Text")

        ' The download button sizes itself to its text and is then placed 8 pixels left of Cancel.
        ' For example, with Cancel at Left 300 and a download width of 90, it lands at 300 - 8 -
        ' 90 = 202.
        Me.btnDownload.tbAutoSizeEx = True
        Me.btnDownload.Location = New System.Drawing.Point(Me.btnCancel.Left - 8 - Me.btnDownload.Width, Me.btnDownload.Top)
        ' The format string receives the old version as {0}, the new version as {1}, and "64" or
        ' "32" as {2}.
        Me.lblInfo.Text = String.Format(Language.GetString("Main.Upgrade.Label.UpgradeInfo"), _strOldVersion, Me._strUpdateVersion, IIf(Me._isUpdateForX64, "64", "32"))
        Me.lblMessage.Text = Language.GetString("Main.Message.DownloadingNewVersion")
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        ' An unforced close on an update whose version string starts with "3" exits the whole app
        ' for the two listed version types. _AppExit is set first so that the close which Exit
        ' triggers is not cancelled below.
        If Me.GetForcedToUpgrade() = False AndAlso Me._strUpdateVersion.StartsWith("3") Then
            If Me._CurrentVersionType = "dorrimex20" OrElse Me._CurrentVersionType = "64tbzs20" Then '这个是BasicVision版本 ，关闭升级窗口时，直接退出程序
                Me._AppExit = True
                Application.Exit()
            End If
        End If

        ' The name check is case-insensitive through ToLower, so any app name containing garrovik
        ' always exits on close.
        If Me._strAppName.ToLower.Contains("garrovik") Then
            Me._AppExit = True
            Application.Exit()
        End If
        ' Otherwise the close is cancelled and the form hides. The download then carries on
        ' silently, and StartToCheckUpdate ignores the call if a download is already running.
        If Me._AppExit = False Then
            e.Cancel = True
            Me._blnDownloadSilently = True
            Me.Hide()
            Me.StartToCheckUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Reads ForcedToUpgrade from the server config ini. Appending "" turns Nothing into an empty
    ''' string, and the comparison is case-insensitive. Any error yields False.
    ''' </summary>
    Private Function GetForcedToUpgrade() As Boolean
        Dim isForce As Boolean = False
        Try
            Dim ForcedToUpgrade As String = IniClass.GetIniSectionKey("Setting", "ForcedToUpgrade", Folder.ConfigServerIniFile) & ""
            If ForcedToUpgrade.ToLower = "true" Then
                isForce = True
            End If
        Catch ex As Exception

        End Try
        Return isForce
    End Function

    Private Sub btnDownload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        Me._blnDownloadSilently = False
        Me.SetView(True)
        Me.StartToCheckUpdate()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub rtfHistory_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles rtfHistory.LinkClicked
        ' Opens the clicked link text, skipping empty links.
        If e.LinkText.Length > 0 Then
            Common.OpenExplorer(e.LinkText)
        End If
    End Sub

    Public Sub StartToCheckUpdate()
        Try
            ' RunWorkerAsync throws while the worker is busy, so repeat calls from the button, a
            ' close or the constructor become no-ops.
            If Me.bgwCheckUpdate.IsBusy Then
                Return
            End If
            Me.bgwCheckUpdate.RunWorkerAsync()
        Catch ex As Exception
        End Try
    End Sub

#Region "BackCheck"

    ''' <summary>
    ''' Runs on a worker thread, so every UI update goes through SetUpdateMsg or DownloadCallBack,
    ''' which marshal back to the form thread. The download goes to a .mark file and is renamed to
    ''' Upgrade.dat only after it completes and passes the hash check. The completion handler
    ''' therefore sees Upgrade.dat only when it is whole.
    ''' </summary>
    Private Sub bgwCheckUpdate_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwCheckUpdate.DoWork
        Try
            ' Set before the network check so that the completion handler can still find an
            ' Upgrade.dat left by an earlier silent run.
            Me._strUpdateFile = Path.Combine(Path.GetDirectoryName(Me._strMainExeFile), "Upgrade.dat")
            Dim updateFilelenFromServer As Long
            Dim dowloadfileTemp As String
            Dim folderPath As String = "tbUpgrade"
            If Folder.AppType = RunType.dorrimex Then
                folderPath = "airUpgrade"
            End If
            Me._strUpdateFolder = Path.Combine(Path.GetTempPath(), folderPath)
            ' With no network the worker stops here. Completion then reports failure unless an
            ' earlier Upgrade.dat already exists.
            If My.Computer.Network.IsAvailable = False Then
                Me.SetUpdateMsg(Language.GetString("Main.Message.NetworkDisconnectCanNotUpgrade"))
                Exit Sub
            End If
            Me.SetUpdateMsg(Language.GetString("Main.Message.DownloadingNewVersion"))
            Try
                '先删除temp里面相关的文件
                If Directory.Exists(Me._strUpdateFolder) Then
                    Directory.Delete(Me._strUpdateFolder, True)
                End If
            Catch
            End Try
            dowloadfileTemp = Me._strUpdateFile & ".mark" ' 中间文件

            ' The server size is stored in the config ini and compared with any existing
            ' Upgrade.dat. Equal lengths skip the download; for example, 10485760 against a local
            ' file of 10485760 bytes counts as complete.
            updateFilelenFromServer = Utility.GetFileSizeByUrl(Me._strUrl)  '(*^__^*) 嘻嘻，这个fileLen，单位为字节

            Me.SetUpdateFileLength(updateFilelenFromServer.ToString)
            If Me.CheckUpdateFileIsFull(Me._strUpdateFile, updateFilelenFromServer.ToString) Then
                Exit Sub
            End If
            Try
                ' Clears a partial .mark file from an interrupted run so the download starts
                ' fresh.
                If File.Exists(dowloadfileTemp) Then
                    File.Delete(dowloadfileTemp)
                End If
            Catch ex As Exception
                Common.LogException("delete .tmp failed：" & ex.ToString)
            End Try

            ' Uses a 60-second timeout, and progress is reported through DownloadCallBack. When
            ' this returns False, nothing is moved and completion reports failure.
            If Utility.DownLoadFile(Me._strUrl, dowloadfileTemp, 60, AddressOf Me.DownloadCallBack) Then
                Try
                    ' File.Move fails when the target exists, so the old Upgrade.dat is removed
                    ' first.
                    If File.Exists(Me._strUpdateFile) Then
                        File.Delete(Me._strUpdateFile)
                    End If

                    If Not String.IsNullOrEmpty(Me._strZipMD5) Then
                        Dim localMd5 As String = String.Empty
                        Using fstrm As New System.IO.FileStream(dowloadfileTemp, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                            '计算指定Stream 对象的哈希值
                            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
                            Dim bytResult As Byte() = md5.ComputeHash(fstrm)
                            localMd5 = quameVik.CoreFoundation.Common.ToHexString(bytResult)
                        End Using

                        ' On a mismatch the worker returns before the move, leaving no
                        ' Upgrade.dat, so completion shows the failure path.
                        If Not localMd5.Equals(_strZipMD5) Then
                            Exit Sub
                        End If
                    End If

                    File.Move(dowloadfileTemp, Me._strUpdateFile)
                Catch ex As Exception
                    Common.LogException("download complete, create .dat failed:" & ex.ToString)
                End Try
            End If

        Catch ex As Exception
            Common.LogException(ex.ToString, "bgwCheckUpdate_DoWork")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork. Every path, whether failure, silent finish or launching
    ''' the updater, ends at AppExit below, which closes the form and exits the application.
    ''' </summary>
    Private Sub bgwCheckUpdate_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwCheckUpdate.RunWorkerCompleted
        Try
            If Not File.Exists(Me._strUpdateFile) Then
                Me.ShowUpdateFailed()
                Common.LogException("Update not exist", "ShowUpdateFailed:")
                Exit Try
            End If
            Me.prgDownload.tbPlayValue = 100
            Me.SetUpdateMsg(Language.GetString("Download.Cell.DoenloadCompleted"))
            ' A hidden silent download stops here, and the finished Upgrade.dat stays in place for
            ' the size check on a later run.
            If Me._blnDownloadSilently AndAlso Me.Visible = False Then
                Exit Try
            End If
            ' Warns the user when a process with the main exe's name, compared case-insensitively,
            ' is running, restoring the form first if it is minimized.
            Dim isExist As Boolean = Me.CheckProcessExist(Path.GetFileNameWithoutExtension(_strMainExeFile))
            Dim startUpdate As Boolean = True
            If isExist Then
                If Me.WindowState = FormWindowState.Minimized Then
                    Me.Show()
                    Me.WindowState = FormWindowState.Normal
                    Me.Activate()
                End If
                Dim dr = MessageBox.Show(Me, String.Format(Language.GetString("Main.Message.UpdateNow"), _strAppName), Language.GetString("Common.Info"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                If dr <> Windows.Forms.DialogResult.OK Then
                    startUpdate = False
                End If
            End If
            If startUpdate Then
                ' An unzip result of 0 or less counts as failure. Upgrade.dat is deleted in that
                ' case so the next run downloads it again instead of passing the size check.
                If Utility.unzip(Me._strUpdateFile, Me._strUpdateFolder) <= 0 Then
                    If File.Exists(Me._strUpdateFile) Then
                        File.Delete(Me._strUpdateFile)
                    End If
                    Me.ShowUpdateFailed()
                    Common.LogException(String.Format("Update Unzip failure:{0}", Me._strUpdateFolder), "ShowUpdateFailed:")
                    Exit Try
                End If
                StartLiveUpdateExe(Me._strMainExeFile, Me._strUpdateVersion, Me._strUpdateFile, Me._strUpdateFolder)
            End If
        Catch ex As Exception
            Common.LogException(ex.ToString, "bgwCheckUpdate_RunWorkerCompleted")
        End Try
        Me.AppExit()
    End Sub

    ''' <summary>
    ''' Shows the same go-to-website warning and opens a fallback page chosen by app type. The
    ''' dorrimex7 and tbIPhoneZone pages add a "64" or "32" bit parameter. Other app types show
    ''' nothing.
    ''' </summary>
    Private Sub ShowUpdateFailed()
        If Folder.AppType = RunType.dorrimex Then
            MessageBox.Show(Me, String.Format(Language.GetString("Update.Message.GoToWebSite")), Language.GetString("Common.Info"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Common.OpenExplorer(Me._strGarroVikUpdate)
        ElseIf Folder.AppType = RunType.dorrimex7 Then
            MessageBox.Show(Me, String.Format(Language.GetString("Update.Message.GoToWebSite")), Language.GetString("Common.Info"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Dim addr = String.Format("http://www.helper-site.example/zhushou/?from=update&bit={0}", IIf(Me._isUpdateForX64, "64", "32"))
            If Utility.IsPanda() Then
                '猪猪助手
                addr = String.Format("http://www.panda-site.example/?form=update&bit={0}", IIf(Me._isUpdateForX64, "64", "32"))
            End If
            Common.OpenExplorer(addr)
        ElseIf Folder.AppType = RunType.tbIPhoneZone Then ''(*^__^*) 嘻嘻，Zone自动更新失败，则转到猪猪官方网站
            MessageBox.Show(Me, String.Format(Language.GetString("Update.Message.GoToWebSite")), Language.GetString("Common.Info"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Dim address = String.Format("http://zone.helper-site.example/login?bit={0}", IIf(Me._isUpdateForX64, "64", "32"))
            Common.OpenExplorer(address)
        End If
    End Sub
    ''' <summary>
    ''' The server is stopped first; a failure there is logged and the launch still goes ahead. The
    ''' updater receives four quoted arguments: the main exe path, the app.zip path, the new
    ''' version, and "1" or "0" for 64-bit.
    ''' </summary>
    Private Sub StartLiveUpdateExe(ByVal softPath As String, ByVal upgradeVersion As String, ByVal upgradeFile As String, ByVal upgradeFolder As String)
        Try
            ApplicationEntry.KillServer()
        Catch ex As Exception
            Common.LogException(ex.ToString, "StartLiveUpdateExe_UnSetUsbServiceManager")
        End Try
        Try
            Dim strAppPath As String
            Dim strZip As String
            Dim strArgs As String
            strAppPath = Path.Combine(upgradeFolder, "LiveUpdate.exe")          '(*^__^*) 嘻嘻，动态生成的dll文件和目录下的
            strZip = Path.Combine(upgradeFolder, "app.zip")
            strArgs = """" + softPath + """ " + _
                """" + strZip + """ " + _
                """" + upgradeVersion + """ " + _
                """" & IIf(_isUpdateForX64, "1", "0") & """"
            ' Both LiveUpdate.exe and app.zip must have been extracted into the upgrade folder, or
            ' nothing is started.
            If strAppPath.Length > 0 AndAlso File.Exists(strAppPath) AndAlso File.Exists(strZip) Then '路径不能为空，要存在，否则不执行
                Process.Start(strAppPath, strArgs)
            End If
        Catch ex As Exception
            Common.LogException(ex.ToString, "StartLiveUpdateExe")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Download progress arrives on a worker thread and is re-invoked on the form thread. The
    ''' percentage uses floating division, then CInt rounding, so 1 of 3 bytes gives 33 and
    ''' 2,500,000 of 10,000,000 gives 25. A length of 0 leaves the bar at 0 instead of dividing by
    ''' zero.
    ''' </summary>
    Private Sub DownloadCallBack(ByVal sender As Object, ByVal e As DownLoadEventArgs)
        If Me.InvokeRequired Then
            Me.Invoke(New System.EventHandler(Of DownLoadEventArgs)(AddressOf Me.DownloadCallBack), New Object() {sender, e})
            Return
        End If
        Dim percent As Integer = 0
        If e.Length > 0 Then
            percent = CInt((e.ReceiveLength * 100 / e.Length))
        End If
        Me.prgDownload.tbPlayValue = percent
    End Sub

    Private Delegate Sub SetViewHandler(ByVal blnDownload As Boolean)
    ''' <summary>
    ''' True shows the progress bar and message and hides both buttons; False does the reverse. The
    ''' delegate lets it be called from any thread.
    ''' </summary>
    Private Sub SetView(ByVal blnDownload As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New SetViewHandler(AddressOf Me.SetView), New Object() {blnDownload})
            Return
        End If

        If blnDownload Then
            Me.btnDownload.Visible = False
            Me.btnCancel.Visible = False
            Me.prgDownload.Visible = True
            Me.lblMessage.Visible = True
        Else
            Me.btnDownload.Visible = True
            Me.btnCancel.Visible = True
            Me.prgDownload.Visible = False
            Me.lblMessage.Visible = False
        End If
    End Sub

    Private Delegate Sub SetUpdateMsgHandler(ByVal strMessage As String)
    Private Sub SetUpdateMsg(ByVal strMessage As String)
        If Me.InvokeRequired Then
            Me.Invoke(New SetUpdateMsgHandler(AddressOf Me.SetUpdateMsg), New Object() {strMessage})
            Return
        End If
        Me.lblMessage.Text = strMessage
    End Sub

    ''' <summary>
    ''' Compares the decimal strings of the local and server lengths, so they must match exactly. A
    ''' missing file or an error while reading it gives False.
    ''' </summary>
    Private Function CheckUpdateFileIsFull(ByVal strUpdateFile As String, ByVal strServerFileLength As String) As Boolean
        Dim result As Boolean = False
        If File.Exists(strUpdateFile) Then
            Try
                Dim fi As New FileInfo(strUpdateFile)
                If String.Compare(fi.Length.ToString, strServerFileLength) = 0 Then
                    result = True
                End If
            Catch
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Setting _AppExit before Close stops OnFormClosing from cancelling and hiding again.
    ''' </summary>
    Private Sub AppExit()
        Try
            Me._AppExit = True
            Me.Close()
            Application.Exit()
        Catch ex As Exception
            Common.LogException(ex.ToString, "AppExit")
        End Try
    End Sub

    ''' <summary>
    ''' Reading ProcessName can throw for a process that exits during enumeration; such entries are
    ''' skipped. The match ignores case and stops at the first hit.
    ''' </summary>
    Private Function CheckProcessExist(ByVal processName As String) As Boolean
        Dim isExist As Boolean = False
        Dim module_processes() As Process = Process.GetProcesses()
        Dim oneProcess As Process
        For Each oneProcess In module_processes
            Try
                If String.Compare(oneProcess.ProcessName, processName, True) = 0 Then
                    isExist = True
                    Exit For
                End If
            Catch
            End Try
        Next
        Return isExist
    End Function

    ''' <summary>
    ''' Reads back the server length that SetUpdateFileLength stored under the Setting section.
    ''' </summary>
    Private Function GetUpdateFileLength() As String
        Dim updateFileLength As String = IniClass.GetIniSectionKey("Setting", "UpdateFileLength", Folder.ConfigIniFile)
        Return updateFileLength
    End Function

    Private Sub SetUpdateFileLength(ByVal length As String)
        IniClass.SetIniSectionKey("Setting", "UpdateFileLength", length, Folder.ConfigIniFile)
    End Sub

    ''' <summary>
    ''' Double-clicking the title exits at once, bypassing the hide-and-download behaviour of a
    ''' normal close.
    ''' </summary>
    Private Sub lblTitle_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTitle.DoubleClick
        Me._AppExit = True
        Me.Close()
        Application.Exit()
    End Sub

    Protected Overrides Sub WndProc(ByRef M As System.Windows.Forms.Message)
        ' 0x4A is WM_COPYDATA. Only this WParam value is inspected, and a "ReloadSkin" payload
        ' triggers a skin reload. Every message still reaches the base handler afterwards.
        If M.Msg = &H4A AndAlso CInt(M.WParam) = 61728 Then
            Try
                Dim appMessage As New COPYDATASTRUCT()
                Dim otp As Type = appMessage.GetType()
                appMessage = M.GetLParam(otp)
                Dim strMsg As String = appMessage.lpData
                If strMsg = "ReloadSkin" Then ''(*^__^*) 嘻嘻，换肤设置
                    ReadMeForm.ReloadSkinThread()
                End If
            Catch ex As Exception
                Common.LogException(ex.ToString, "WndProc_ReloadSkin")
            End Try
        End If
        MyBase.WndProc(M)
    End Sub

End Class
