Imports System.IO
Imports System.Net
Imports System.Text
Imports quameVik.CoreFoundation

Namespace Global.quameVik.Update

    ''' <summary>
    ''' Numbering starts at 1, so the next member is 2 and no member has the value 0, which is the
    ''' default of an unset variable of this type.
    ''' </summary>
    Public Enum ModelKey
        修复红叉弹窗 = 1
        提示重启电脑
    End Enum

    Public Enum ActionDataType
        弹窗次数 = 1
        成功下载KB3097877
        成功安装KB3097877
        点击立即重启
    End Enum

    Public Enum FunctionSucceed
        成功 = 1
        失败 = 2
    End Enum

    Public Enum ActionCollectType
        Helper
    End Enum

    ''' <summary>
    ''' One statistics row.
    ''' </summary>
    Public Class OperateActionInfo
        ''' <summary>
        ''' GetJsonObject writes every public field by reflection under its own name, so adding,
        ''' renaming or removing a field here changes the keys sent to the server.
        ''' </summary>
        Public fromtype As String
        Public deviceid As String
        Public sourceModel As String
        Public model As String
        Public dataType As String
        Public operateTime As String
        Public PhoneNumberDes As String
        Public SerialNumber As String
        Public modelIndex As String
        Public businessId As String
        Public userId As String
        Public searchKey As String
        Public devicemodel As String
        Public osversion As String
        Public succeed As String
        Public errormessage As String
        Public memo As String
    End Class

    Public Class ActionCollectProtobuf
        ''' <summary>
        ''' Each public field becomes a string property named after the field. A field holding
        ''' Nothing becomes an empty string because CStr(Nothing) &amp; "" is empty.
        ''' </summary>
        Public Shared Function GetJsonObject(ByVal info As OperateActionInfo) As JsonObject
            Dim obj As New JsonObject()
            For Each field As Reflection.FieldInfo In GetType(OperateActionInfo).GetFields()
                obj.Add(field.Name, New JsonPrimitive(CStr(field.GetValue(info)) & ""))
            Next
            Return obj
        End Function

        Public Shared Function GetJsonString(ByVal value As JsonValue) As String
            Return value.ToString()
        End Function
    End Class

    ''' <summary>
    ''' The statistics rows of one kind, kept one JSON array a line in the document folder
    ''' until they are sent to the address of Setting/StatisticsUrl in the server ini.
    ''' </summary>
    Public Class ActionCollectDB
        ''' <summary>
        ''' Holds one instance per ActionCollectType, created on first request under the
        ''' dictionary's lock, so every caller of a type shares the same row list and file.
        ''' </summary>
        Private Shared ReadOnly mInstances As New Dictionary(Of ActionCollectType, ActionCollectDB)
        Private ReadOnly mType As ActionCollectType
        Private ReadOnly mFile As String
        ''' <summary>
        ''' Each entry is one line of the .dat file and must parse as a JSON array, because
        ''' SendDataToServer parses every entry as one.
        ''' </summary>
        Private ReadOnly mRows As New List(Of String)

        Public Shared Function GetInstance(ByVal type As ActionCollectType) As ActionCollectDB
            SyncLock mInstances
                If Not mInstances.ContainsKey(type) Then mInstances(type) = New ActionCollectDB(type)
                Return mInstances(type)
            End SyncLock
        End Function

        Friend Sub New(ByVal type As ActionCollectType)
            mType = type
            ' The file is named after the enum member, e.g. Helper gives ActionCollect_Helper.dat
            ' in the document folder.
            mFile = Path.Combine(Folder.DocumentFolder, "ActionCollect_" & type.ToString() & ".dat")
            ' Rows from earlier runs are loaded so unsent ones survive a restart. Nothing reaches
            ' the file again until SaveDataTable is called.
            If File.Exists(mFile) Then mRows.AddRange(File.ReadAllLines(mFile, Encoding.UTF8))
        End Sub

        Public Sub AddRow(ByVal strJson As String)
            SyncLock mRows
                mRows.Add(strJson)
            End SyncLock
        End Sub

        Public Sub SaveDataTable()
            SyncLock mRows
                ' Rewrites the whole file with the current rows, which includes sent rows unless
                ' SendDataToServer was told to clear them.
                File.WriteAllLines(mFile, mRows.ToArray(), Encoding.UTF8)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Posts the kept rows when there are more than intMinCount; with blnClearSent the
        ''' rows the server took are dropped. False when nothing was sent.
        ''' </summary>
        Public Function SendDataToServer(ByVal intMinCount As Integer, ByVal blnClearSent As Boolean, ByVal strVersion As String) As Boolean
            Dim rows As String()
            SyncLock mRows
                ' The copy is taken under the lock so the network post below runs without holding
                ' it. Rows added meanwhile go after the copied ones.
                rows = mRows.ToArray()
            End SyncLock
            ' With intMinCount 5, five rows return False and six are posted. The zero-length test
            ' still stops an empty post when intMinCount is negative.
            If rows.Length = 0 OrElse rows.Length <= intMinCount Then Return False

            Dim data As New JsonArray()
            For Each strRow As String In rows
                ' The items of every row's array are flattened into one array, so rows [a,b] and
                ' [c] are sent as data [a,b,c].
                data.AddRange(CType(JsonValue.Parse(strRow), IEnumerable(Of JsonValue)))
            Next
            Dim body As New JsonObject()
            body.Add("type", New JsonPrimitive(mType.ToString()))
            body.Add("version", New JsonPrimitive(strVersion))
            body.Add("data", data)
            Try
                ' The address is read from the server ini on every call.
                Dim strUrl As String = Global.Helper.IniClass.GetIniSectionKey("Setting", "StatisticsUrl", Folder.ConfigServerIniFile)
                Using client As New WebClient()
                    client.Encoding = Encoding.UTF8
                    client.Headers(HttpRequestHeader.ContentType) = "application/json"
                    ' The response body is ignored. Any exception, such as a network failure or an
                    ' HTTP error status, is logged below and gives False with all rows kept.
                    client.UploadString(strUrl, body.ToString())
                End Using
            Catch ex As Exception
                Common.LogException(ex.ToString(), "SendDataToServer")
                Return False
            End Try
            If blnClearSent Then
                SyncLock mRows
                    ' Removes only the snapshot's rows, which are the first ones, so rows added
                    ' during the upload stay. The change is in memory only until SaveDataTable
                    ' runs.
                    mRows.RemoveRange(0, rows.Length)
                End SyncLock
            End If
            Return True
        End Function
    End Class

End Namespace
