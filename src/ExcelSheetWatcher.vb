' Watches Excel SheetChange events through myApp, which the caller must assign. When a cell's
' local text starts with graph( and has balanced braces, parentheses and square brackets, it sends
' the text and cell position to a single Form2. That dialog opens only while flag slot 2 is 0.
' UseForm opens the same dialog with no formula, and CloseForm closes and releases it.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports stdole

Public Class ExcelSheetWatcher

    Public WithEvents myApp As Excel.Application
    ''' <summary>
    ''' A single Form2 is created in the constructor and reused for every match.
    ''' </summary>
    Private graphDialog As Form2
    Private Const MOKakkoBefore As String = "{"
    Private Const MOKakkoAfter As String = "}"

    Private Const XYKakkoBefore As String = "["
    Private Const XYKakkoAfter As String = "]"


    Sub New()
        graphDialog = New Form2

    End Sub

    Private Sub myApp_SheetChange(ByVal Sh As Object, ByVal Target As Microsoft.Office.Interop.Excel.Range) Handles myApp.SheetChange
        Dim T1 As String

        ' FormulaLocal of a multi-cell range is an array, so only single-cell changes pass the
        ' String type check, and empty text is skipped below.
        T1 = Target.FormulaLocal.GetType.Name

        If T1 = "String" Then
            Try
                Dim pstr As String
                pstr = Target.FormulaLocal
                If pstr.Length > 0 Then
                    StrJob(pstr, Target.Row, Target.Column)
                End If
            Catch ex As Exception
                Exit Sub
            End Try

        End If
    End Sub

    Private Sub StrJob(ByVal InStr As String, ByRef PRow As Integer, ByRef Pcolumn As Integer)
        Dim YB As Integer
        Dim YA As Integer

        Dim P1 As Integer

        ' The trimmed, lower-cased text before the first "(" must be "graph". Example: "
        ' GRAPH(sin(x))" gives P1 7, then "graph", and two of each parenthesis.
        P1 = FindX("(", InStr, 1)

        If P1 < 1 Then

            Exit Sub
        End If

        If LCase(Trim(Mid(InStr, 1, P1 - 1))) <> "graph" Then
            Exit Sub
        End If

        YA = CountStr(MOKakkoBefore, InStr)
        YB = CountStr(MOKakkoAfter, InStr)

        ' Only the counts of each bracket pair are compared, not their order, so ")(" passes.
        If YA <> YB Then
            Exit Sub
        End If

        YB = CountStr("(", InStr)
        YA = CountStr(")", InStr)

        If YA <> YB Then
            Exit Sub
        End If

        YB = CountStr(XYKakkoBefore, InStr)
        YA = CountStr(XYKakkoAfter, InStr)

        If YA <> YB Then
            Exit Sub
        End If

        ' The formula and cell are sent on every match, so an open dialog is updated, while Show
        ' runs only the first time.
        graphDialog.SendAppObj(myApp, InStr)

        graphDialog.SendCellAddress(PRow, Pcolumn)

        If Get_MuxF(2) = 0 Then
            graphDialog.Show()
            Set_MuxF(2, 1)
        End If

    End Sub

    Public Sub UseForm()
        graphDialog.SendAppObj(myApp, "")

        ' Row 0 and column 0 lie outside Excel's 1-based cells and mark that no cell is involved.
        graphDialog.SendCellAddress(0, 0)

        If Get_MuxF(2) = 0 Then
            graphDialog.Show()
            Set_MuxF(2, 1)
        End If
    End Sub

    ''' <summary>
    ''' StrJob and UseForm use graphDialog, so neither may run after this.
    ''' </summary>
    Public Sub CloseForm()

        graphDialog.Close()
        graphDialog = Nothing


    End Sub
End Class
