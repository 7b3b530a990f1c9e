Imports System.Collections.Generic

Public Class VersionCompare


    ''' <summary>
    ''' 比较两个版本号，返回较新的版本号字符串，如果相同则返回空。支持的版本格式如4.0.401、1.1A.2009.2v，不支持的格式包括1.1-1、1.2.2009.2 build3
    ''' </summary>
    Public Shared Function CompareVersion(ByVal ver1 As String, ByVal ver2 As String) As String
        ' A null or empty argument on either side yields the same empty result as equal versions,
        ' so callers cannot tell the two cases apart.
        If String.IsNullOrEmpty(ver1) OrElse String.IsNullOrEmpty(ver2) Then
            Return String.Empty
        End If

        ' Versions that differ only in case or surrounding whitespace count as equal; the analyzer
        ' lowercases and trims the same way before tokenizing.
        If ver1.Trim.ToLower = ver2.Trim.ToLower Then
            Return String.Empty
        End If

        Dim va1 As New VersionAnalyzer
        va1.SetSourceString(ver1)
        Dim va2 As New VersionAnalyzer
        va2.SetSourceString(ver2)
        Dim minLength As Integer
        Dim slist1 As String() = Nothing
        Dim slist2 As String() = Nothing
        Dim tlist1 As VersionAnalyzer.CharType() = Nothing
        Dim tlist2 As VersionAnalyzer.CharType() = Nothing

        Try
            va1.Analyze(slist1, tlist1)
            va2.Analyze(slist2, tlist2)
        Catch ex As Exception

        End Try

        ' Only the positions both token lists share are compared pairwise; any extra tokens on the
        ' longer side are handled once the last shared position is reached.
        minLength = CInt(IIf(slist1.Length > slist2.Length, slist2.Length, slist1.Length))

        ' For example, "4.0.401" becomes the tokens "4", ".", "0", ".", "401", typed Number,
        ' Signal, Number, Signal, Number.
        For i As Integer = 0 To minLength - 1
            ' When the token types differ at a position, nothing is decided there and the loop
            ' moves on; Signal tokens have no Case branch, so separators never decide either.
            If tlist1(i) = tlist2(i) Then
                Select Case tlist1(i)
                    Case VersionAnalyzer.CharType.Number
                        ' Two tokens shorter than 10 characters (the digit count of
                        ' Integer.MaxValue) are parsed as Integer; when either is longer, both
                        ' are parsed as Long.
                        If slist1(i).Length < Integer.MaxValue.ToString.Length AndAlso slist2(i).Length < Integer.MaxValue.ToString.Length Then
                            If Integer.Parse(slist1(i)) > Integer.Parse(slist2(i)) Then
                                Return ver1
                            ElseIf Integer.Parse(slist1(i)) < Integer.Parse(slist2(i)) Then
                                Return ver2
                            End If
                        Else
                            If Long.Parse(slist1(i)) > Long.Parse(slist2(i)) Then
                                Return ver1
                            ElseIf Long.Parse(slist1(i)) < Long.Parse(slist2(i)) Then
                                Return ver2
                            End If
                        End If
                    Case VersionAnalyzer.CharType.Letter
                        ' Single letters are compared by character code, so "1.1b" beats "1.1a".
                        If slist1(i).Length = 1 AndAlso slist2(i).Length = 1 Then
                            If slist1(i).ToCharArray()(0) > slist2(i).ToCharArray()(0) Then
                                Return ver1
                            ElseIf slist1(i).ToCharArray()(0) < slist2(i).ToCharArray()(0) Then
                                Return ver2
                            End If
                        Else
                            ' A multi-letter token is ranked by the highest-indexed keyword it
                            ' contains, because later matches overwrite earlier ones: "betafinal"
                            ' ranks 3. A token with none of the keywords ranks -1, so "beta" (1)
                            ' beats "rc" (-1).
                            Dim alphaList As String() = New String() {"alpha", "beta", "ultra", "final"}
                            Dim iVer1 As Integer = -1
                            Dim iVer2 As Integer = -1
                            For j As Integer = 0 To alphaList.Length - 1
                                If slist1(i).Contains(alphaList(j)) Then
                                    iVer1 = j
                                End If
                                If slist2(i).Contains(alphaList(j)) Then
                                    iVer2 = j
                                End If
                            Next

                            ' Equal ranks, including two tokens without keywords, decide nothing
                            ' and the loop continues.
                            If iVer1 > iVer2 Then
                                Return ver1
                            ElseIf iVer1 < iVer2 Then
                                Return ver2
                            End If

                        End If
                End Select
            End If

            ' Reached only if every shared position tied. If both lists have the same length, the
            ' loop then ends and the function returns an empty string.
            If i = minLength - 1 AndAlso slist1.Length <> slist2.Length Then
                Dim typeList() As VersionAnalyzer.CharType
                Dim strList() As String
                Dim newVersion As String
                Dim oldVersion As String

                ' Type and string lists always have equal lengths, so this picks the version with
                ' more tokens as the presumed newer one.
                If tlist1.Length > tlist2.Length Then
                    typeList = tlist1
                    strList = slist1
                    newVersion = ver1
                    oldVersion = ver2
                Else
                    typeList = tlist2
                    strList = slist2
                    newVersion = ver2
                    oldVersion = ver1
                End If

                ' The first extra Letter token that holds a keyword decides the result: "1.0"
                ' against "1.0beta" returns "1.0", while against "1.0final" it returns "1.0final".
                For j As Integer = minLength To typeList.Length - 1
                    If typeList(j) = VersionAnalyzer.CharType.Letter Then
                        If strList(j).Contains("alpha") OrElse strList(j).Contains("beta") Then
                            Return oldVersion
                        ElseIf strList(j).Contains("ultra") OrElse strList(j).Contains("final") Then
                            Return newVersion
                        End If
                    End If
                Next

                ' Extra tokens without a deciding keyword, such as the ".1" in "1.0.1", make the
                ' longer version the newer one.
                Return newVersion

            End If

        Next

        Return String.Empty


    End Function


    ''' <summary>
    ''' Splits a lowercased, trimmed version string into runs of consecutive characters of the same
    ''' class: digits, letters or anything else.
    ''' </summary>
    Private Class VersionAnalyzer
        Private source As Char()
        ''' <summary>
        ''' Read advances this cursor, and SetSourceString resets it, so each call to
        ''' SetSourceString restarts tokenizing from the start.
        ''' </summary>
        Private index As Integer = 0
        Private length As Integer = 0

        Friend Sub SetSourceString(ByVal source As String)
            ' On empty input the source stays unset and the length stays 0, so Read returns False
            ' at once and Analyze produces empty arrays.
            If String.IsNullOrEmpty(source) Then
                Exit Sub
            End If
            Me.source = source.Trim.ToLower.ToCharArray
            Me.index = 0
            Me.length = Me.source.Length
        End Sub


        Friend Sub Analyze(ByRef sArray As String(), ByRef tArray As CharType())
            Dim tempstr As String = String.Empty
            Dim stype As CharType
            Dim temptype As CharType = CharType.Init

            Dim sList As New List(Of String)
            Dim tList As New List(Of CharType)

            ' Read appends each character to tempstr, so on a class change the last character
            ' belongs to the new run. For "4.": "4" is stored and "." starts the next run.
            While Me.Read(tempstr, stype)
                If temptype = VersionAnalyzer.CharType.Init OrElse stype = temptype Then
                    temptype = stype
                Else
                    Dim pickStr As String = tempstr.Substring(tempstr.Length - 1, 1)
                    tempstr = tempstr.Substring(0, tempstr.Length - 1)
                    sList.Add(tempstr)
                    tList.Add(temptype)
                    temptype = stype
                    tempstr = pickStr
                End If
            End While

            ' Flushes the final run, which no later class change would otherwise close.
            If tempstr <> String.Empty Then
                sList.Add(tempstr)
                tList.Add(temptype)
            End If

            sArray = sList.ToArray()
            tArray = tList.ToArray()
        End Sub

        Private Function Read(ByRef str As String, ByRef type As CharType) As Boolean
            Read = False
            type = VersionAnalyzer.CharType.Unknow
            If Me.index < Me.length Then
                Dim num As Integer = AscW(Me.source(Me.index))
                ' Codes 48 to 57 are the ASCII digits '0' to '9'.
                If num > 47 AndAlso num < 58 Then
                    type = VersionAnalyzer.CharType.Number
                ElseIf num > 96 AndAlso num < 123 Then
                    type = VersionAnalyzer.CharType.Letter
                Else
                    type = VersionAnalyzer.CharType.Signal
                End If
                str += Me.source(Me.index)
                Me.index += 1
                Read = True
            End If
        End Function

        ''' <summary>
        ''' Init marks that no run has started yet; Unknow is set only when Read has no more
        ''' characters to return.
        ''' </summary>
        Friend Enum CharType
            Init = 0
            Number = 1
            Letter = 2
            Signal = 3
            Unknow = 4
        End Enum

    End Class

End Class
