' Wraps the Windows ANSI profile API to read, write, list, count and delete sections and keys in
' INI files. Each public method except GetFixRedCross takes the file path as an argument and calls
' kernel32 directly. Reads go through preallocated null-filled string buffers that are cut to the
' length the API returns. When Nothing is passed as the section or key name, the API returns a
' null-separated list of names instead of a value. The count methods walk that list, and the list
' methods return it with its separators intact. The only shared state is the config path cached by
' the shared constructor, which only GetFixRedCross reads.
Imports quameVik.CoreFoundation

Public Class IniClass
    ''' <summary>
    ''' The ANSI variants are declared with ByVal String buffers, so the API writes its result into
    ''' the preallocated string passed in.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpAllKeyName As String, ByVal lpFileName As String) As Integer
    Private Shared mConfigPath As String = ""

    Shared Sub New()
        ' Runs once before first use of the class; later calls to GetFixRedCross read this cached
        ' path.
        mConfigPath = Folder.ConfigServerIniFile
    End Sub

    ''' <summary>
    ''' 返回指定节点下，指定键的指，没有返回空字符""
    ''' </summary>
    Public Shared Function GetIniSectionKey(ByVal sSection As String, ByVal sKey As String, ByVal sIniFileName As String) As String

        Dim sTemp As String
        Dim lReturn As Integer
        Dim sDefault As String = ""
        ' The buffer holds 255 characters, so longer values come back cut to what fits.
        sTemp = New String(Chr(0), 255)
        lReturn = GetPrivateProfileString(sSection, sKey, sDefault, sTemp, Len(sTemp), sIniFileName)

        ' The return value counts only the copied characters, so Left drops the unused buffer
        ' tail; a missing key copies the empty default and yields "".
        Return Left(sTemp, lReturn).Replace(Chr(0), "")
    End Function

    ''' <summary>
    ''' 设置指定种，指定键的值
    ''' </summary>
    Public Shared Function SetIniSectionKey(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sIniFileName As String) As Boolean
        Dim lReturn As Integer
        lReturn = WritePrivateProfileString(sSection, sKey, sValue, sIniFileName)

        ' The API returns nonzero on success, so any nonzero result maps to True.
        Return IIf(lReturn = 0, False, True)
    End Function

    ''' <summary>
    ''' 返回指定节点的键数
    ''' </summary>
    Public Shared Function GetIniSectionKeyCount(ByVal sSection As String, ByVal sIniFileName As String) As Integer

        Dim sKeyBuf As String
        Dim lReturn As Integer
        Dim i As Integer
        Dim j As Integer
        sKeyBuf = New String(Chr(0), 1024)
        i = 0

        Dim sKey As String = Nothing
        Dim sDefault As String = ""
        ' Passing Nothing as the key makes the API fill the buffer with every key name in the
        ' section, each ending in Chr(0).
        lReturn = GetPrivateProfileString(sSection, sKey, sDefault, sKeyBuf, 1024, sIniFileName)

        sKeyBuf = Microsoft.VisualBasic.Left(sKeyBuf, lReturn)

        j = InStr(sKeyBuf, Chr(0))
        ' Counts one name per terminator until no terminator is left or an empty entry is reached;
        ' for "a\0b\0", j is 2 twice and the count is 2.
        Do While j > 1

            i = i + 1
            sKeyBuf = Mid(sKeyBuf, j + 1)
            j = InStr(sKeyBuf, Chr(0))
        Loop

        Return i
    End Function

    ''' <summary>
    ''' 返回指定节点下所有的键名，没有为空
    ''' </summary>
    Public Shared Function GetIniSectionAllKey(ByVal sSection As String, ByVal sIniFileName As String) As String

        Dim sKeyTemp As String
        Dim sKey As String = ""
        Dim lReturn As Integer
        Dim sKeyBuf As String
        sKeyBuf = New String(Chr(0), 1024)

        Dim sNewKey As String = Nothing
        Dim sDefault As String = ""
        ' A Nothing key asks for the section's key names rather than one value.
        lReturn = GetPrivateProfileString(sSection, sNewKey, sDefault, sKeyBuf, 1024, sIniFileName)
        sKeyTemp = (Left(sKeyBuf, lReturn))
        ' Only the trailing terminator is trimmed, so "a\0b\0" returns "a\0b" and callers must
        ' split on Chr(0).
        sKey = sKeyTemp.TrimEnd(Chr(0))

        Return sKey
    End Function

    ''' <summary>
    ''' 设置指定节点下的所有的键
    ''' </summary>
    Public Shared Sub SetIniSectionAllKey(ByVal sSection As String, ByVal sAllKey As String, ByVal sIniFileName As String)
        ' The API reads Chr(0)-separated "key=value" entries ending in a double null; the appended
        ' Chr(0), plus the terminator added during marshalling, supplies that end. The existing
        ' section content is replaced.
        sAllKey = sAllKey & IIf(sAllKey.EndsWith(Chr(0)), "", Chr(0))
        WritePrivateProfileSection(sSection, sAllKey, sIniFileName)
    End Sub

    ''' <summary>
    ''' 返回文件的所有节数目
    ''' </summary>
    Public Shared Function GetIniSectionCount(ByVal sIniFileName As String) As Integer

        Dim sKeyBuf As String
        Dim lReturn As Integer
        Dim i As Integer
        Dim j As Integer
        sKeyBuf = New String(Chr(0), 1024)
        i = 0

        Dim sSection As String = Nothing
        Dim sKey As String = Nothing
        Dim sDefault As String = ""
        ' With both section and key set to Nothing, the API returns all section names in the file,
        ' counted by the same loop as the key count.
        lReturn = GetPrivateProfileString(sSection, sKey, sDefault, sKeyBuf, 1024, sIniFileName)

        sKeyBuf = Microsoft.VisualBasic.Left(sKeyBuf, lReturn)

        j = InStr(sKeyBuf, Chr(0))
        Do While j > 1

            i = i + 1
            sKeyBuf = Mid(sKeyBuf, j + 1)
            j = InStr(sKeyBuf, Chr(0))
        Loop

        Return i
    End Function

    Public Shared Function GetIniAllSection(ByVal sIniFileName As String) As String
        Dim sSectionBuf As String
        Dim lReturn As Integer

        ' This buffer is ten times the size of the key buffers, to leave room for the full section
        ' list.
        sSectionBuf = New String(Chr(0), 1024 * 10)

        Dim sAllSection As String
        Dim sSection As String = Nothing
        Dim sKey As String = Nothing
        Dim sDefault As String = ""
        lReturn = GetPrivateProfileString(sSection, sKey, sDefault, sSectionBuf, 1024 * 10, sIniFileName)
        Dim sTemp As String = Microsoft.VisualBasic.Left(sSectionBuf, lReturn)

        sAllSection = sTemp.TrimEnd(Chr(0))
        Return sAllSection
    End Function

    Public Shared Sub DeleteSection(ByVal sSection As String, ByVal sIniFileName As String)
        Dim lReturn As Integer
        Dim sKey As String = Nothing
        Dim sKeyValue As String = Nothing
        ' A Nothing key makes the API remove the whole section.
        lReturn = WritePrivateProfileString(sSection, sKey, sKeyValue, sIniFileName)
    End Sub

    Public Shared Sub DeleteSectionKey(ByVal sSection As String, ByVal sKey As String, ByVal sIniFileName As String)
        Dim lReturn As Integer
        Dim sKeyValue As String = Nothing

        ' A Nothing value makes the API remove just this key.
        lReturn = WritePrivateProfileString(sSection, sKey, sKeyValue, sIniFileName)
    End Sub

    Public Shared Function GetFixRedCross() As Boolean
        Dim result As Boolean = True
        ' Appending "" turns a Nothing result into an empty string, so ToLower cannot fail on it.
        Dim temp As String = GetIniSectionKey("Setting", "FixRedCross", mConfigPath) & ""
        ' Only a value of "false" in any letter case disables the setting; a missing or other
        ' value leaves it True.
        If temp.ToLower = "false" Then
            result = False
        End If
        Common.Log("FixRedCross" & mConfigPath.ToString())
        Return result
    End Function
End Class
