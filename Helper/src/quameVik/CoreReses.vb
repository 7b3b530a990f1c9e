Imports System.IO
Imports System.Resources
Imports quameVik.CoreFoundation

Namespace Global.quameVik.CoreReses

    ''' <summary>
    ''' The skin in use is Setting/Skin of Settings.ini; its bitmaps are &lt;name&gt;.png in Skin\&lt;skin&gt;\
    ''' beside the program. A bitmap the skin lacks comes from the resources.
    ''' </summary>
    Public Class Skin
        Private Shared mInstance As Skin
        Private mSkinFolder As String = ""
        ' Where each handed-out bitmap came from, so that a reload can fetch it again.
        Private ReadOnly mOrigins As New Dictionary(Of Image, Object())

        Public Shared Function Instance() As Skin
            If mInstance Is Nothing Then
                mInstance = New Skin()
                mInstance.GetSkin(False)
            End If
            Return mInstance
        End Function

        Public Sub GetSkin(ByVal blnReload As Boolean)
            Dim strSkin As String = Global.Helper.IniClass.GetIniSectionKey("Setting", "Skin", Folder.ConfigIniFile)
            mSkinFolder = If(strSkin.Length > 0, Path.Combine(Folder.AppFolder, "Skin", strSkin), "")
            If blnReload Then
                For Each origin As Object() In mOrigins.Values
                    CType(origin(2), Dictionary(Of String, Object)).Remove(CStr(origin(0)))
                Next
            End If
        End Sub

        Public Function GetSkinBitmap(ByVal strName As String, ByVal resourceManager As ResourceManager, ByVal cache As Dictionary(Of String, Object), ByVal culture As Globalization.CultureInfo) As Bitmap
            If Not cache.ContainsKey(strName) Then
                Dim strFile As String = Path.Combine(mSkinFolder, strName & ".png")
                Dim bmp As Bitmap
                If mSkinFolder.Length > 0 AndAlso File.Exists(strFile) Then
                    bmp = New Bitmap(New MemoryStream(File.ReadAllBytes(strFile)))
                Else
                    bmp = CType(resourceManager.GetObject(strName, culture), Bitmap)
                End If
                cache(strName) = bmp
                If bmp IsNot Nothing Then mOrigins(bmp) = New Object() {strName, resourceManager, cache, culture}
            End If
            Return CType(cache(strName), Bitmap)
        End Function

        ''' <summary>
        ''' The bitmap of the skin in use for one handed out before; any other image stays.
        ''' </summary>
        Public Function Refresh(ByVal img As Image) As Image
            Dim origin As Object() = Nothing
            If img Is Nothing OrElse Not mOrigins.TryGetValue(img, origin) Then Return img
            Return GetSkinBitmap(CStr(origin(0)), CType(origin(1), ResourceManager), CType(origin(2), Dictionary(Of String, Object)), CType(origin(3), Globalization.CultureInfo))
        End Function
    End Class

End Namespace
