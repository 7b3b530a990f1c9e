' Shows an update log in a rich text box, localizes the close button and title, and reapplies the
' skin on request. On load, GetLanguageName reads a language code from Settings.ini in the
' documents subfolder chosen by GetDocumentFolder, and falls back to the installed UI culture.
' WndProc watches for a WM_COPYDATA message tagged for skin reload, and then ReloadSkinThread
' refreshes the shared skin and reapplies it to every open tbBaseGuiForm.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports quameVik.CoreFoundation
Imports quameVik.CoreReses
Imports quameVik.Components
Imports System.IO
Public Class ReadMeForm
    Inherits tbBaseGuiForm

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.Icon = My.Resources.helper

        ' When the version check fails, the form gets rounded corners, a 678x484 back panel and a
        ' visible close button, and the banner is hidden.
        If (Not Common.VerIs30()) Then
            FilletRadius = 5
            pnlBack1.Size = New Size(678, 484)
            btnClose.Visible = True
            pnlBanner.Visible = False
        End If
    End Sub

    Private Sub ReadMeForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim Language As String = GetLanguageName() '加载系统语言

        ' Exact "zh-CN" is tested before the broader "zh-" prefix, so "zh-TW", for example, gets
        ' the second branch; Vietnamese changes only the button text, leaving the title untouched.
        If Language = "zh-CN" Then            '设置按钮名字和窗体标题
            btnClose.Text = "关闭(&C)"
            Me.Text = "更新日志"
        ElseIf Language.StartsWith("zh-") Then '设置按钮名字和窗体标题
            btnClose.Text = "關閉(&C)"
            Me.Text = "更新日誌"
        ElseIf Language.StartsWith("ja-JP") Then
            btnClose.Text = "閉じる(&C)"
            Me.Text = "更新日記"
        ElseIf Language.StartsWith("vi-VN") Then '设置按钮名字
            btnClose.Text = "Đóng(&C)"
        Else
            btnClose.Text = "Close(&C)"
        End If

        ' Hiding the banner frees space, so the back panel takes the form height minus 50.
        If Utility.IsPanda Then
            pnlBanner.Visible = False
            pnlBack1.Height = Height - 50
        End If

    End Sub

    Private Function GetLanguageName() As String
        Dim returnValue As String = ""

        Dim strDir As String = GetDocumentFolder()
        ' The trim and the added backslash give exactly one separator before the file name.
        Dim strIniFile As String = strDir.TrimEnd("\"c) & "\Settings.ini"
        If File.Exists(strIniFile) Then
            returnValue = IniClass.GetIniSectionKey("Setting", "Language", strIniFile)
        End If

        ' An INI file that is missing or empty, or a blank value, falls back to the OS culture
        ' name; "en-US", for example, reaches the English branch.
        If String.IsNullOrEmpty(returnValue) Then
            returnValue = My.Computer.Info.InstalledUICulture.Name
        End If

        Return returnValue
    End Function

    Private Sub RichTextBox1_LinkClicked(ByVal sender As System.Object, ByVal e As LinkClickedEventArgs) Handles RichTextBox1.LinkClicked
        Try

            Dim linkText As String = e.LinkText
            ' Any exception from starting the link is swallowed, so a bad link does nothing.
            Process.Start(linkText)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Me.Click is also handled, so a click on the bare form surface closes it too.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click, Me.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The folder name follows whichever executable sits beside the application, checked in this
    ''' order. It defaults to "Welmero" when none is found. The returned path ends with a
    ''' backslash.
    ''' </summary>
    Private Function GetDocumentFolder() As String
        Dim strDocumentFolder As String = String.Empty
        Dim strFolderName As String = "Welmero"
        Dim strCurrentDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c) & "\"

        strDocumentFolder = strCurrentDir & "Welmero.exe"
        If File.Exists(strDocumentFolder) Then
            strFolderName = "Welmero"

        Else
            strDocumentFolder = strCurrentDir & "iClover.exe"
            If File.Exists(strDocumentFolder) Then
                strFolderName = "iClover"

            Else
                strDocumentFolder = strCurrentDir & "Dongbo.exe"
                If File.Exists(strDocumentFolder) Then
                    strFolderName = "Dongbo"

                End If
            End If

        End If

        ' Only the chosen folder name reaches the result, which takes the form of the Documents
        ' path, a backslash, the folder name and a trailing backslash.
        Return String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).TrimEnd("\"c), strFolderName)
    End Function

    ''' <summary>
    ''' The large image shows only while the pointer is over the small one.
    ''' </summary>
    Private Sub picTuiCodeSmall_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picTuiCodeSmall.MouseMove
        picTuiCodeLarge.Visible = True
    End Sub

    Private Sub picTuiCodeSmall_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles picTuiCodeSmall.MouseLeave
        picTuiCodeLarge.Visible = False
    End Sub

    Private Sub lblWelmero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblWelmero.Click, picWelmero.Click
        Common.OpenExplorer("http://social.example/assistant")
    End Sub

    Private Sub lblTui_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTui.Click, picTui.Click
        Common.OpenExplorer("http://social.example/push")
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_COPYDATA As Integer = &H4A
        ' Only a message with both this wParam tag and the payload "ReloadSkin" triggers a reload;
        ' every message, matched or not, still reaches the base WndProc.
        Const WM_COPYDATA_RELOADSKIN As Integer = &HF120

        If m.Msg = WM_COPYDATA AndAlso CInt(m.WParam) = WM_COPYDATA_RELOADSKIN Then
            Try
                Dim lpcpystruct As COPYDATASTRUCT
                lpcpystruct = m.GetLParam(lpcpystruct.GetType)
                Dim strDataDetail As String = lpcpystruct.lpData
                If strDataDetail = "ReloadSkin" Then
                    ReloadSkinThread()
                End If
            Catch ex As Exception
                Common.LogException(ex.ToString, "WndProc_ReloadSkin")
            End Try
        End If

        MyBase.WndProc(m)
    End Sub

    Public Shared Sub ReloadSkinThread()
        Try
            ' The skin is fetched before the loop, so each form's OverridSkin runs against the
            ' refreshed skin.
            Skin.Instance.GetSkin(True)

            ' The loop walks a copy of OpenForms, because DoEvents can open or close forms
            ' mid-loop, which would break enumeration of the live collection.
            For Each frm As Form In New System.Collections.ArrayList(Application.OpenForms)
                If TypeOf frm Is tbBaseGuiForm Then
                    CType(frm, tbBaseGuiForm).OverridSkin()
                    Application.DoEvents()
                End If
            Next
        Catch ex As Exception
            Common.LogException(ex.ToString, "ReloadSkinThread")
        End Try

    End Sub

End Class
