' Provides character-set and substring search helpers over 1-based string positions, plus thin
' wrappers around an Excel application object held in a shared watcher. SearchX builds on FindX,
' and PickUpInStr uses FindX to cut out the text between two delimiter characters. A small
' module-level Boolean array serves as numbered flags through Set_MuxF and Get_MuxF. A fixed list
' of work file names is reset by FileDeleteSetIni, filled by FileDeleteSet, and then removed from
' disk by WorkFileDelete.
Option Explicit On
Imports Microsoft.Office.Interop

Module Module1
    ''' <summary>
    ''' Valid flag numbers are 1 to MaxMuxx - 1, so the accessors never touch slots 0 and MaxMuxx of
    ''' the array.
    ''' </summary>
    Private Const MaxMuxx As Integer = 20
    Dim muxx(MaxMuxx) As Boolean
    Dim myAppW As New ExcelSheetWatcher
    Const pSection As String = "DATA628"
    Const KeyStr As String = "DOC2R43"
    ''' <summary>
    ''' Slots 1 to 100 hold recorded work file names, slot 0 is never written, and FileCount is the
    ''' number of filled slots.
    ''' </summary>
    Dim FileName(100) As String
    Dim FileCount As Integer
    ''' <summary>
    ''' Treats str0 as a set of characters and returns the smallest 1-based position at or after
    ''' startp in str1 where any of them occurs, or 0 if none does. For example, FindX("ab",
    ''' "xxbxa", 1) finds b at 3 and a at 5, and returns 3.
    ''' </summary>
    Public Function FindX(ByVal str0 As String, ByVal str1 As String, ByVal startp As Integer)
        Dim i, I2, tsu As Object
        Dim ch As Object
        tsu = 0
        For I2 = 1 To str0.Length
            ch = Mid(str0, I2, 1)
            i = startp
            Do While i <= str1.Length And Not (ch = Mid(str1, i, 1))
                i = i + 1
            Loop
            ' An i of Length + 1 means the scan ran off the end without a match, so that character
            ' is ignored.
            If i <> str1.Length + 1 Then
                If tsu <> 0 Then
                    If tsu > i Then
                        tsu = i
                    End If
                Else
                    tsu = i
                End If
            End If
        Next I2
        FindX = tsu
    End Function

    ''' <summary>
    ''' Works like FindX, but skips characters inside parentheses opened at or after startp, so only
    ''' matches at nesting depth zero count. With str0 "," and str1 "f(a,b),c", the comma at 4 is
    ''' passed over because Hk is 1 there. The ")" at 6 brings Hk back to 0, and 7 is returned.
    ''' </summary>
    Public Function FindXHi(ByVal str0 As String, ByVal str1 As String, ByVal startp As Integer)
        Dim i, I2, tsu As Object
        Dim ch As Object
        tsu = 0
        Dim Hk As Object
        For I2 = 1 To str0.Length
            ch = Mid(str0, I2, 1)
            Hk = 0
            i = startp
            ' AndAlso stops the test before Mid reads past the end, and a matching character is
            ' still skipped while Hk is above zero.
            Do While Not (i > str1.Length) AndAlso (Not (ch = Mid(str1, i, 1)) Or Hk > 0)
                If "(" = Mid(str1, i, 1) Then
                    Hk = Hk + 1
                End If
                If ")" = Mid(str1, i, 1) Then
                    Hk = Hk - 1
                End If
                i = i + 1
            Loop
            If i <> str1.Length + 1 Then
                If tsu <> 0 Then
                    If tsu > i Then
                        tsu = i
                    End If
                Else
                    tsu = i
                End If
            End If
        Next I2
        FindXHi = tsu
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first occurrence of str1 as a contiguous substring of
    ''' str2 at or after num1, or 0 if there is none. The first character fixes a candidate start
    ''' symed, and each later character must be found exactly at num1. On a mismatch, the search
    ''' restarts from symed + 1. Trace of SearchX("ab", "aab", 1): a is found at 1, b is found at 3
    ''' rather than 2, the search restarts from 2, a is found at 2 and b at 3, so the result is 2.
    ''' </summary>
    Public Function SearchX(ByVal str1 As String, ByVal str2 As String, ByVal num1 As Long)
        Dim jj, cnt1, m As Integer
        Dim ch As Object
        Dim tempm, symed As Object
        Dim flag As Boolean
        cnt1 = str1.Length()
        jj = str2.Length()
        flag = False
        ' If fewer than cnt1 characters remain from num1 to the end of str2, no match can fit.
        If cnt1 > jj + 1 - num1 Then
            SearchX = 0
            Exit Function
        End If
        For m = 1 To cnt1
            ch = Mid(str1, m, 1)
            tempm = FindX(ch, str2, num1)
            If tempm = 0 Then
                SearchX = 0
                Exit Function
            End If
            If m = 1 Then
                symed = tempm
                num1 = tempm + 1
            Else
                If tempm > 0 And flag Then
                    num1 = tempm + 1
                Else
                    If tempm = num1 And Not (flag) Then
                        num1 = tempm + 1
                    Else
                        num1 = symed + 1
                        ' Setting m to 0 lets Next raise it to 1, so matching restarts with the
                        ' first character of str1 from the new num1.
                        m = 0
                        If cnt1 > jj + 1 - num1 Then
                            SearchX = 0
                            Exit Function
                        End If
                    End If
                End If
            End If
            flag = False
        Next
        SearchX = symed
    End Function

    ''' <summary>
    ''' Replaces every non-overlapping occurrence of str1 in str0 with str2, scanning left to right
    ''' and jumping past each match. When the window reaches its last possible start without a
    ''' match, the remaining tail is appended in one piece. For example, SubstituteX("abcab", "ab",
    ''' "X") gives "XcX", and a str0 shorter than str1 is returned unchanged.
    ''' </summary>
    Public Function SubstituteX(ByVal str0 As String, ByVal str1 As String, ByVal str2 As String) As String
        Dim i, l1, l2, l3 As Integer
        Dim work1, outp As String
        l1 = Len(str0) : l2 = Len(str1) : l3 = Len(str2)
        If l1 < l2 Then
            SubstituteX = str0
            Exit Function
        End If
        i = 1
        outp = ""
        While i <= l1 - l2 + 1
            work1 = Mid(str0, i, l2)
            If work1 = str1 Then
                outp = outp + str2
                i = i + l2
                ' When a match ends beyond the last window start, the leftover characters,
                ' possibly none, are copied so they are not lost.
                If i > l1 - l2 + 1 Then
                    outp = outp + Mid(str0, i, Len(str0) - i + 1)
                End If
            Else
                If i + 1 <= l1 - l2 + 1 Then
                    outp = outp + Mid(str0, i, 1)
                Else
                    outp = outp + Mid(str0, i, Len(str0) - i + 1)
                End If
                i = i + 1
            End If
        End While
        SubstituteX = outp
    End Function


    ''' <summary>
    ''' Compares each single character of InpStr with MatchStr, so a MatchStr longer than one
    ''' character never counts.
    ''' </summary>
    Public Function CountStr(ByRef MatchStr, ByRef InpStr) As Integer
        Dim i, c, Count As Integer
        c = Len(InpStr)
        Count = 0
        For i = 1 To c
            If Mid$(InpStr, i, 1) = MatchStr Then
                Count = Count + 1
            End If
        Next
        CountStr = Count
    End Function
    ''' <summary>
    ''' Because FindX is used, BeforeStr and AfterStr act as sets of characters, and their first
    ''' occurrences from the start are taken. For example, "a[bc]d" with "[" and "]" gives "bc". If
    ''' BeforeStr is absent, bef is 0 and the result runs from the first character. If AfterStr is
    ''' absent or comes earlier, the result is an empty string.
    ''' </summary>
    Public Function PickUpInStr(ByRef InStr As String, ByRef BeforeStr As String, ByRef AfterStr As String) As String
        Dim bef, aft As Integer
        bef = FindX(BeforeStr, InStr, 1)
        aft = FindX(AfterStr, InStr, 1)
        If aft > bef Then
            PickUpInStr = Mid(InStr, bef + 1, aft - bef - 1)
            Exit Function
        End If
        PickUpInStr = ""
    End Function
    ''' <summary>
    ''' Looks up a defined name in the active workbook through late binding on sender, and any
    ''' failure, such as a missing name, yields an empty string.
    ''' </summary>
    Public Function get_nameFromApp(ByRef sender As Object, ByRef namep As String) As String
        Try
            get_nameFromApp = sender.ActiveWorkbook.Names(namep).Value
        Catch e As Exception
            get_nameFromApp = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns False instead of raising when the name cannot be deleted.
    ''' </summary>
    Public Function erase_nameFromApp(ByRef sender As Object, ByRef namep As String) As Boolean
        Try
            sender.ActiveWorkbook.Names(namep).Delete()
            erase_nameFromApp = True
        Catch e As Exception
            erase_nameFromApp = False
        End Try
    End Function
    ''' <summary>
    ''' An out-of-range number leaves every flag untouched and only shows an error message.
    ''' </summary>
    Public Sub Set_MuxF(ByRef Num As Integer, ByRef Dat As Boolean)
        If Num > 0 AndAlso Num < MaxMuxx Then
            muxx(Num) = Dat
        Else
            MsgBox("クリティカルエラー(19)")
        End If
    End Sub
    ''' <summary>
    ''' An out-of-range number shows the message and returns the default False.
    ''' </summary>
    Public Function Get_MuxF(ByRef Num As Integer) As Boolean
        If Num > 0 AndAlso Num < MaxMuxx Then
            Get_MuxF = muxx(Num)
        Else
            MsgBox("クリティカルエラー(20)")
        End If
    End Function

    ''' <summary>
    ''' The watcher instance is shared by all of this module's methods, and Remove_App_XEvent clears
    ''' its application reference again.
    ''' </summary>
    Public Sub Setup_App_XEvent(ByRef applicationObject)
        myAppW.myApp = applicationObject
    End Sub
    Public Sub Remove_App_XEvent()
        myAppW.myApp = Nothing
    End Sub

    Public Sub UseFormBegin()
        myAppW.UseForm()
    End Sub


    ''' <summary>
    ''' Resets only the count, so old names stay in the array but WorkFileDelete no longer reaches
    ''' them.
    ''' </summary>
    Public Sub FileDeleteSetIni()
        FileCount = 0
    End Sub
    Public Sub FileDeleteSet(ByRef InFileName As String)
        FileCount = FileCount + 1
        ' Past 100 names, the count is held at 100 and the new name is dropped, with a warning
        ' that further work files must be deleted by hand.
        If FileCount > 100 Then
            MsgBox("作業ファイル数が１００を超えましたので" + vbCr + vbLf + "これ以上関数グラフを作成すると手作業で作業ファイルを削除しなければなりません")
            FileCount = 100
        Else
            FileName(FileCount) = InFileName
        End If
    End Sub
    ''' <summary>
    ''' Deletes each recorded file in turn, reports any failure in a message box and carries on.
    ''' FileCount is not reset here, so FileDeleteSetIni is needed before a new list is recorded.
    ''' </summary>
    Public Sub WorkFileDelete()
        Dim i As Integer
        For i = 1 To FileCount
            Try
                Kill(FileName(i))
            Catch e As Exception
                MsgBox(e.ToString)
            End Try
        Next
    End Sub
    Public Sub DisConnectF()
        myAppW.CloseForm()
    End Sub
End Module
