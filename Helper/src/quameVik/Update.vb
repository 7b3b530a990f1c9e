Imports System.IO
Imports System.Net
Imports System.Text
Imports quameVik.CoreFoundation

Namespace Global.quameVik.Update

    ''' <summary>
    ''' A new store account to register.
    ''' </summary>
    Public Class AccountInfo
        ''' <summary>
        ''' frmRegister's constructor escapes these and sends them as the email and newPassword
        ''' fields, not as the account's own login.
        ''' </summary>
        Public Email As String = ""
        Public Password As String = ""
    End Class

    ''' <summary>
    ''' The store account an action runs for; StoreUrl is the store's address.
    ''' </summary>
    Public Class AppleAccountInfo
        Public AppleId As String = ""
        Public Password As String = ""
        ''' <summary>
        ''' StoreUrl may or may not end in '/': OnShown trims trailing slashes before it appends "/"
        ''' and the action, so both "x/store/" and "x/store" post to "x/store/agree".
        ''' </summary>
        Public StoreUrl As String = ""
        Public UserAgent As String = ""
        Public AppleMsg As String = ""
    End Class

    ''' <summary>
    ''' The form fields (url-encoded) that the store asked for with the action.
    ''' </summary>
    Public Class ActionPara
        ''' <summary>
        ''' Appended after a single '&amp;' only when non-empty, so it must already be escaped
        ''' "name=value" pairs with no leading '&amp;'.
        ''' </summary>
        Public Params As String = ""
    End Class

    ''' <summary>
    ''' Members count up from 1, so the five states are 1 to 5; the tests pass 1 to 5 as the
    ''' /appleaction state and expect agree, changemethodtype, editaddress, register and activeemail
    ''' in that order.
    ''' </summary>
    Public Enum SoftDownloadErrorState
        需要AGREE = 1
        需要ChangeMethodTypeIDTo1
        需要修改地址
        需要注册
        需要激活
    End Enum

    ''' <summary>
    ''' Runs one action with the store for the account when shown: one POST to
    ''' StoreUrl/&lt;action&gt; with the user agent of WininetManager. Result tells whether the
    ''' store accepted it; the form then closes itself.
    ''' </summary>
    Public Class frmAction
        Inherits Form

        ''' <summary>
        ''' Fixed at construction, so each form instance sends exactly one request for one action.
        ''' </summary>
        Private ReadOnly mApple As AppleAccountInfo
        Private ReadOnly mAction As String
        Private ReadOnly mParams As String

        ''' <summary>
        ''' Stays False unless the whole response was read and OnAccepted returned without throwing.
        ''' </summary>
        Public Property Result As Boolean
        Public Property BuyParams As String = ""

        ''' <summary>
        ''' Protected, so only subclasses create it, each fixing its action name; the form has no
        ''' border and no taskbar entry.
        ''' </summary>
        Protected Sub New(ByVal apple As AppleAccountInfo, ByVal strAction As String, ByVal strParams As String)
            mApple = apple
            mAction = strAction
            mParams = strParams
            Me.FormBorderStyle = FormBorderStyle.None
            Me.ShowInTaskbar = False
        End Sub

        ''' <summary>
        ''' Nothing is sent until the form is shown, and the form always closes itself afterwards,
        ''' so ShowDialog returns once the exchange is over, whatever its outcome.
        ''' </summary>
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create(mApple.StoreUrl.TrimEnd("/"c) & "/" & mAction), HttpWebRequest)
                request.Method = "POST"
                ' 30000 ms bounds both GetRequestStream and GetResponse.
                request.Timeout = 30000
                request.UserAgent = WininetManager.UserAgent
                request.ContentType = "application/x-www-form-urlencoded"
                ' With Params "terms=3" the body is "appleId=...&password=...&terms=3"; with empty
                ' Params it ends after the password.
                Dim body As Byte() = Encoding.UTF8.GetBytes("appleId=" & Uri.EscapeDataString(mApple.AppleId) & "&password=" & Uri.EscapeDataString(mApple.Password) & If(mParams.Length > 0, "&" & mParams, ""))
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(body, 0, body.Length)
                End Using
                ' GetResponse throws WebException on an error status such as 403, so a refusal
                ' lands in the Catch and Result stays False.
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Me.OnAccepted(reader.ReadToEnd())
                    Me.Result = True
                End Using
            Catch ex As Exception
                ' Errors are logged under "frmAction.<action>" and swallowed; callers see only
                ' Result.
                Common.LogException(ex.ToString(), "frmAction." & mAction)
            End Try
            Me.Close()
        End Sub

        ''' <summary>
        ''' Gets the whole response body; it runs before Result is set, so an exception here leaves
        ''' Result False.
        ''' </summary>
        Protected Overridable Sub OnAccepted(ByVal strAnswer As String)
        End Sub
    End Class

    Public Class frmAgree
        Inherits frmAction

        Public Sub New(ByVal apple As AppleAccountInfo, ByVal para As ActionPara)
            MyBase.New(apple, "agree", para.Params)
        End Sub

        ''' <summary>
        ''' The store answers the agreement with the parameters of the purchase.
        ''' </summary>
        Protected Overrides Sub OnAccepted(ByVal strAnswer As String)
            Me.BuyParams = strAnswer
        End Sub
    End Class

    Public Class frmConvertWizard
        Inherits frmAction

        Public Sub New(ByVal apple As AppleAccountInfo, ByVal para As ActionPara)
            MyBase.New(apple, "changemethodtype", para.Params)
        End Sub
    End Class

    Public Class frmEditAddress
        Inherits frmAction

        Public Sub New(ByVal apple As AppleAccountInfo, ByVal para As ActionPara)
            MyBase.New(apple, "editaddress", para.Params)
        End Sub
    End Class

    Public Class frmRegister
        Inherits frmAction

        Public Sub New(ByVal apple As AppleAccountInfo, ByVal user As AccountInfo)
            ' The register body carries the new user's fields instead of any ActionPara
            ' parameters.
            MyBase.New(apple, "register", "email=" & Uri.EscapeDataString(user.Email) & "&newPassword=" & Uri.EscapeDataString(user.Password))
        End Sub
    End Class

    Public Class frmActiveEmail
        Inherits frmAction

        Public Sub New(ByVal apple As AppleAccountInfo, ByVal para As ActionPara, ByVal strActionID As String)
            ' With Params "terms=3" and id "7" the extra fields become "terms=3&actionId=7".
            MyBase.New(apple, "activeemail", para.Params & "&actionId=" & Uri.EscapeDataString(strActionID))
        End Sub
    End Class

End Namespace
