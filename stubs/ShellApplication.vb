' Stand-in for the Windows shell's "Shell.Application" object, which CreateObject finds by its
' ProgId (there is no COM here). Namespace(25) lists the shortcuts of this machine's desktop
' folder: .desktop files whose Exec line names the program. The verb "锁定到任务栏(&K)" pins a
' shortcut by copying it into the taskbar's pinned folder; "从任务栏脱离(&K)" unpins it.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Models shell folders, items and verbs with plain files; a verb's pinned state is fixed when
''' Verbs runs, by whether the copy in TaskbarFolder exists.
''' </summary>
<ProgId("Shell.Application"), ComVisible(True)>
Public Class ShellApplication

    Public Shared ReadOnly Property TaskbarFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Internet Explorer", "Quick Launch", "User Pinned", "TaskBar")
        End Get
    End Property

    ''' <summary>
    ''' vDir is ignored and the desktop folder is always returned, unlike the real Namespace, which
    ''' opens the folder it is given.
    ''' </summary>
    Public Function [Namespace](ByVal vDir As Object) As ShellFolder
        Return New ShellFolder(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
    End Function
End Class

Public Class ShellFolder
    Private ReadOnly mPath As String

    Public Sub New(ByVal strPath As String)
        mPath = strPath
    End Sub

    Public Function Items() As List(Of ShellFolderItem)
        Dim list As New List(Of ShellFolderItem)
        If Directory.Exists(mPath) Then
            For Each strFile As String In Directory.GetFiles(mPath)
                list.Add(New ShellFolderItem(strFile))
            Next
        End If
        Return list
    End Function
End Class

Public Class ShellFolderItem
    Public ReadOnly Property Path As String

    Public Sub New(ByVal strPath As String)
        Path = strPath
    End Sub

    Public ReadOnly Property IsLink As Boolean
        Get
            Return Path.EndsWith(".desktop")
        End Get
    End Property

    Public ReadOnly Property GetLink As ShellLinkObject
        Get
            Return New ShellLinkObject(Path)
        End Get
    End Property

    Public ReadOnly Property PinnedFile As String
        Get
            Return IO.Path.Combine(ShellApplication.TaskbarFolder, IO.Path.GetFileName(Path))
        End Get
    End Property

    Public Function Verbs() As List(Of FolderItemVerb)
        Return New List(Of FolderItemVerb) From {New FolderItemVerb(Me, File.Exists(PinnedFile))}
    End Function
End Class

Public Class ShellLinkObject
    Public ReadOnly Property Path As String = ""

    ' The program the Exec line starts, "mono" and quotes left out.
    Public Sub New(ByVal strFile As String)
        For Each strLine As String In File.ReadAllLines(strFile)
            If Not strLine.StartsWith("Exec=") Then Continue For
            Dim strCommand As String = strLine.Substring(5).Trim()
            If strCommand.StartsWith("mono ") Then strCommand = strCommand.Substring(5).TrimStart()
            If strCommand.StartsWith("""") Then
                Path = strCommand.Substring(1, strCommand.IndexOf(""""c, 1) - 1)
            Else
                Path = strCommand.Split(" "c)(0)
            End If
            Exit For
        Next
    End Sub
End Class

Public Class FolderItemVerb
    Private ReadOnly mItem As ShellFolderItem
    Private ReadOnly mPinned As Boolean

    Public Sub New(ByVal item As ShellFolderItem, ByVal blnPinned As Boolean)
        mItem = item
        mPinned = blnPinned
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return If(mPinned, "从任务栏脱离(&K)", "锁定到任务栏(&K)")
        End Get
    End Property

    Public Sub DoIt()
        If mPinned Then
            File.Delete(mItem.PinnedFile)
        Else
            Directory.CreateDirectory(ShellApplication.TaskbarFolder)
            File.Copy(mItem.Path, mItem.PinnedFile, True)
        End If
    End Sub
End Class
