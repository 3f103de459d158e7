' Reads a `graph(...)` formula from Excel's active cell and splits its argument text into an axis
' spec (name, min, max and an optional step) and one or more data series, then passes them to
' GraphDrowS for drawing. The host calls SendAppObj with the Excel application and text, and
' SendCellAddress with a cell position, before Button1 is clicked. Button1 re-reads the active
' cell's formula only when that cell is not where Excel's move-after-Enter would have put the
' selection. A trackbar rescales the selected shape, Button3 toggles the form height, and Button4
' embeds a fresh workbook as an OLE object. Hiding or closing calls Set_MuxF(2, False).
Option Explicit On 
Option Strict Off

Imports System
Imports System.ComponentModel
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic

Public Class Form2
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set only by SendAppObj, and used by every handler that touches Excel, so SendAppObj must be
    ''' called before any button or trackbar event.
    ''' </summary>
    Private applicationObject As Excel.Application
    ''' <summary>
    ''' The text to parse. It comes from SendAppObj and is replaced in Button1_Click by the active
    ''' cell's formula when the active cell has moved.
    ''' </summary>
    Private SelectStr As String

    Const MOKakkoBefore As String = "{"
    Const MOKakkoAfter As String = "}"
    Const XYKakkoBefore As String = "["
    Const XYKakkoAfter As String = "]"

    ''' <summary>
    ''' Cell position from SendCellAddress, compared in Button1_Click with the active cell to decide
    ''' whether SelectStr is still current.
    ''' </summary>
    Private PRow As Integer
    Private PColumn As Integer

    ''' <summary>
    ''' The trackbar value last applied; it starts at 50 in Form2_Load. Scroll scaling divides the
    ''' new value by it, so each scale is relative to the previous one: moving from 50 to 75 scales
    ''' by 1.5.
    ''' </summary>
    Private scaleWH As Integer

    Public Sub New()
        MyBase.New()

        ' この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' Button3 is enabled unless GetUserName returns one of the three names listed below.
    ''' </summary>
    Private Sub Form2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ここにユーザー初期化コードを追加します。

        scaleWH = 50

        Dim XUserName As String
        Dim can_extension As Boolean
        XUserName = GetUserName()
        Select Case XUserName
            Case "tryover" : can_extension = False
            Case "tryuser" : can_extension = False
            Case "ErrorUser" : can_extension = False
            Case Else : can_extension = True
        End Select

        If can_extension = True Then
            Me.Button3.Enabled = True
        Else
            Me.Button3.Enabled = False
        End If

    End Sub

    Public Sub SendAppObj(ByVal sender As Object, ByVal SelStr As String)
        applicationObject = sender
        SelectStr = SelStr
    End Sub

    Public Sub SendCellAddress(ByVal NowRow As Integer, ByVal NowColumn As Integer)
        PRow = NowRow
        PColumn = NowColumn
    End Sub

    ''' <summary>
    ''' Validates the text as `graph(...)`, derives the axis range and step, splits the series into
    ''' parallel arrays indexed from 1, and draws. Every early exit re-enables Button1.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' A third of the primary screen's working width. In the two-value form, the step is (max -
        ' min) divided by this value: a 1920-pixel width gives 640, so a range of 0 to 64 gives a
        ' step of 0.1.
        Dim ScreenWidth As Decimal = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 3
        Dim ZikuName As String
        Dim i As Integer
        Dim X As Integer
        Dim ZikuMax As Decimal
        Dim ZikuMin As Decimal

        Dim ko, kusi, kagi As Integer

        Dim t0, t1, t3, t4 As String
        Dim ZikuXkazu As Integer
        Dim ZikuXName(100) As String
        Dim ZikuXData(100) As String
        Dim ZikuXData2(100) As String
        Dim ZikuXXs(100) As Boolean

        Dim tmpValue As Object
        Dim tmpStr As String
        Dim tmpValue2 As Object
        Dim tmpStr2 As String
        Dim tmpValue3 As Object
        Dim tmpStr3 As String
        Dim ZikuStep As Decimal
        Dim NowRow, NowColumn As Integer
        Dim moveCellOK As Boolean
        moveCellOK = False
        With applicationObject
            NowRow = .ActiveCell.Row
            NowColumn = .ActiveCell.Column
            ' With move-after-Enter on, the cell one step from PRow/PColumn in Excel's move
            ' direction counts as unmoved. For example, PRow 5 with direction down and active row
            ' 6 in the same column keeps the SelectStr from SendAppObj. Any other position reads
            ' the new active cell's formula.
            If .MoveAfterReturn = True Then
                Select Case .MoveAfterReturnDirection
                    Case Excel.XlDirection.xlDown
                        If (PRow + 1) <> NowRow OrElse PColumn <> NowColumn Then moveCellOK = True
                    Case Excel.XlDirection.xlToRight
                        If PRow <> NowRow OrElse (PColumn + 1) <> NowColumn Then moveCellOK = True
                    Case Excel.XlDirection.xlToLeft
                        If PRow <> NowRow OrElse (PColumn - 1) <> NowColumn Then moveCellOK = True
                    Case Excel.XlDirection.xlUp
                        If (PRow - 1) <> NowRow OrElse PColumn <> NowColumn Then moveCellOK = True
                End Select
            Else
                If PRow <> NowRow OrElse PColumn <> NowColumn Then moveCellOK = True
            End If
            If moveCellOK Then
                SelectStr = .ActiveCell.Formula
            End If
        End With
        If SelectStr.Length = 0 Then Exit Sub

        Me.Button1.Enabled = False

        t0 = SelectStr
        t0 = Trim(t0)

        ' The code treats a FindX result below 1 as not found. The trimmed text before the first
        ' "(" must be "graph" in any case.
        ko = FindX("(", t0, 1)
        kagi = FindX(")", t0, 1)

        If ko < 1 Then Me.Button1.Enabled = True : Exit Sub

        t3 = Mid(t0, 1, ko - 1)

        t4 = Trim(t3)
        If LCase(t4) <> "graph" Or ko < 1 Or kagi < 1 Then
            Me.Button1.Enabled = True
            Exit Sub
        End If

        ' The text must end in ")". t3 becomes everything between the first "(" and that final
        ' ")".
        If Mid(t0, t0.Length, 1) = ")" Then
            t3 = Mid(t0, ko + 1, t0.Length - ko - 1)
        Else
            Me.Button1.Enabled = True
            Exit Sub
        End If

        ko = FindX("{", t3, 1) '先頭の{の文字列の位置
        kagi = FindX(",", t3, 1)

        If ko < 1 Or kagi < 1 Then
            Me.Button1.Enabled = True : Exit Sub
        End If

        ' If a "{" comes before the first comma, as in "{a,b},{x,0,10}", the first braced group is
        ' the series list (t1) and the rest is the axis spec (t4). Otherwise, as in "a,{x,0,10}",
        ' the series are the text before the first comma, or up to the first "]" if there is one,
        ' and the axis spec starts at the "{".
        If ko < kagi Then
            '単一のx軸、複数yの時
            kagi = FindX("}", t3, 1)

            If kagi < 1 Then
                Me.Button1.Enabled = True : Exit Sub
            End If

            t1 = Mid(t3, ko, kagi - ko + 1)
            t1 = PickUpInStr(t1, "{", "}")

            t4 = Mid(t3, kagi + 1, t3.Length - kagi)
            t4 = PickUpInStr(t4, "{", "}")
        Else
            ''x軸だけじゃない（他に重複x軸がある時）

            kusi = FindX("]", t3, 1)
            If kusi = 0 Then
                t1 = Mid(t3, 1, kagi - 1)
            Else
                t1 = Mid(t3, 1, kusi)
            End If

            t4 = Mid(t3, ko, t3.Length - ko + 1)
            t4 = PickUpInStr(t4, "{", "}")

        End If
        ' The axis spec must have two or three commas, giving either name,min,max or
        ' name,min,max,step.
        ZikuXkazu = CountStr(",", t4)
        If ZikuXkazu < 2 Or ZikuXkazu > 3 Then
            MsgBox("範囲の設定ミス " & ZikuXkazu)
            Me.Button1.Enabled = True
            Exit Sub
        End If
        'x軸の名前を取得
        kagi = FindX(",", t4, 1)

        ' The axis name comes before the first comma, and the min (tmpStr2) lies between the first
        ' and second commas.
        ZikuName = Mid(t4, 1, kagi - 1)

        'x軸の数値を取得

        kusi = FindX(",", t4, kagi + 1)
        tmpStr2 = Mid(t4, kagi + 1, kusi - kagi - 1)

        ' With two commas, the remainder is the max and the step is derived from ScreenWidth. With
        ' three, the third field is the max and the fourth is the step.
        If ZikuXkazu = 2 Then
            tmpStr = Mid(t4, kusi + 1, t4.Length - kusi)
            With applicationObject
                ' Each bound is first parsed as a decimal literal, with failures ignored. It is
                ' then evaluated by Excel, and any non-COM result overrides the literal, so
                ' formulas are accepted. A COM object result leaves the parsed value, which is
                ' zero if parsing failed.
                tmpValue = .Evaluate(tmpStr)
                Try
                    ZikuMax = Decimal.Parse(tmpStr)
                Catch ex As Exception
                End Try

                Try
                    If tmpValue.GetType().Name = "__ComObject" Then
                    Else
                        ZikuMax = CDec(tmpValue)
                    End If
                Catch ex0 As Exception
                    MsgBox(ex0.ToString())
                End Try

                tmpValue2 = .Evaluate(tmpStr2)
                Try
                    ZikuMin = Decimal.Parse(tmpStr2)
                Catch ex As Exception
                End Try

                Try
                    If tmpValue2.GetType().Name = "__ComObject" Then
                    Else
                        ZikuMin = CDec(tmpValue2)
                    End If
                Catch ex0 As Exception
                    MsgBox(ex0.ToString())
                End Try
                Try
                    ' With two values the step is derived from the range; for example, min 0 and
                    ' max 64 on a 640-unit ScreenWidth give 0.1.
                    ZikuStep = (ZikuMax - ZikuMin) / ScreenWidth
                Catch ex As Exception
                    MsgBox(ex.ToString())
                End Try

            End With
        Else
            kagi = FindX(",", t4, kusi + 1)
            tmpStr = Mid(t4, kusi + 1, kagi - kusi - 1)
            tmpStr3 = Mid(t4, kagi + 1, t4.Length - kagi)
            With applicationObject
                tmpValue = .Evaluate(tmpStr)
                Try
                    ZikuMax = Decimal.Parse(tmpStr)
                Catch ex As Exception
                End Try

                Try
                    If tmpValue.GetType().Name = "__ComObject" Then
                    Else
                        ZikuMax = CDec(tmpValue)
                    End If
                Catch ex0 As Exception
                    MsgBox(ex0.ToString())
                End Try

                tmpValue2 = .Evaluate(tmpStr2)
                Try
                    ZikuMin = Decimal.Parse(tmpStr2)
                Catch ex As Exception
                End Try

                Try
                    If tmpValue2.GetType().Name = "__ComObject" Then
                    Else
                        ZikuMin = CDec(tmpValue2)
                    End If
                Catch ex0 As Exception
                    MsgBox(ex0.ToString())
                End Try

                tmpValue3 = .Evaluate(tmpStr3)
                Try
                    ZikuStep = Decimal.Parse(tmpStr3)
                Catch ex As Exception
                End Try

                Try
                    If tmpValue3.GetType().Name = "__ComObject" Then
                    Else
                        ZikuStep = CDec(tmpValue3)
                    End If
                Catch ex0 As Exception
                    MsgBox(ex0.ToString())
                End Try

            End With

        End If
        '変数t4に軸の名前と軸への数式が代入されている
        kagi = CountStr(",", t1) + 1
        kusi = CountStr("]", t1)
        ZikuXkazu = kagi - kusi
        'カンマの数から後ろいくつかを引いて正しい軸の数を求めている
        If ZikuXkazu = 1 Then
            ' A single plain series uses the axis name and t1 for both data fields. A single
            ' bracketed series takes its own name from before the inner comma and keeps the
            ' bracketed text in ZikuXData2.
            If kusi = 0 Then
                '単一系当たり前
                ZikuXName(1) = ZikuName
                ZikuXData(1) = t1
                ZikuXData2(1) = t1
                'x軸と同じだ
                ZikuXXs(1) = False
            Else
                '多重特殊
                t0 = PickUpInStr(t1, "[", "]")
                kagi = FindXHi(",", t0, 1)
                ZikuXName(1) = Mid(t0, 1, kagi - 1)
                ZikuXData(1) = Mid(t0, kagi + 1, t0.Length - kagi)
                ZikuXData2(1) = "[" & t0 & "]"
                ZikuXXs(1) = True
            End If
        Else
            ' Keeps only the "[", "]" and "," characters of t1, with the GoTo skipping the rest.
            ' For example, "a,[n,b],c" becomes ",[,],", and replacing "[,]" with "@" gives ",@,".
            t3 = ""
            For i = 1 To t1.Length
                t0 = Mid(t1, i, 1)
                If t0 = "[" OrElse t0 = "]" Then
                ElseIf t0 = "," Then
                Else
                    GoTo J501x
                End If
                t3 = t3 & t0
J501x:
            Next
            t4 = SubstituteX(t3, "[,]", "@")
            ' X is the series index here. It starts at 1, each remaining comma advances it, and
            ' each "@" marks the current series as bracketed; for ",@," that is series 2 only.
            X = 1
            For i = 1 To ZikuXkazu
                ZikuXXs(i) = False
            Next
            For i = 1 To t4.Length
                t3 = Mid(t4, i, 1)
                If t3 = "@" Then
                    ZikuXXs(X) = True
                ElseIf t3 = "," Then
                    X = X + 1
                Else
                    MsgBox("error")
                End If
            Next
            ' X is reused as the character position in t1 where the next series starts. Tracing
            ' "a,[n,b],c": series 1 ends at the comma at 2, giving "a", and X becomes 3. Series 2
            ' runs to "]" at 7, giving "[n,b]" with name "n" and data "b", and X moves past the
            ' next comma to 9. Series 3, the last one, takes the rest, "c".
            X = 1
            For i = 1 To ZikuXkazu
                If ZikuXXs(i) = True Then
                    kagi = FindXHi("]", t1, X)
                    ZikuXData2(i) = Trim(Mid(t1, X, kagi - X + 1))
                    kusi = FindXHi(",", ZikuXData2(i), 1)
                    ZikuXName(i) = Trim(Mid(ZikuXData2(i), 2, kusi - 2))
                    ZikuXData(i) = Trim(Mid(ZikuXData2(i), kusi + 1, ZikuXData2(i).Length - kusi - 1))
                    If kagi + 1 < t1.Length Then
                        X = FindX(",", t1, kagi + 1) + 1
                    Else
                        X = -100
                    End If
                Else
                    If i < ZikuXkazu Then
                        kagi = FindXHi(",", t1, X)
                        ZikuXData2(i) = Trim(Mid(t1, X, kagi - X))
                        ZikuXName(i) = ZikuName
                        ZikuXData(i) = Trim(ZikuXData2(i))
                        X = kagi + 1
                    Else
                        ZikuXData2(i) = Trim(Mid(t1, X, t1.Length - X + 1))
                        ZikuXName(i) = ZikuName
                        ZikuXData(i) = Trim(ZikuXData2(i))
                        X = kagi + 1
                    End If
                End If
            Next
        End If
        ' Event handlers are removed before SetAppObjM4 and GraphDrowS run and reinstalled after
        ' them; if either throws, Setup_App_XEvent is skipped and only the message box follows.
        Try
            Remove_App_XEvent()
            SetAppObjM4(applicationObject, TextBox1.Text, TextBox2.Text, TextBox3.Text)
            GraphDrowS(ZikuXkazu, ZikuXName, ZikuXData, ZikuXData2, ZikuXXs, ZikuName, ZikuMin, ZikuMax, ZikuStep)
            Setup_App_XEvent(applicationObject)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Me.Button1.Enabled = True
    End Sub

    ''' <summary>
    ''' Builds a workbook with 1, 2 and 3 in D8:F8 and a clustered column chart placed on Sheet1. It
    ''' saves and closes that workbook, embeds the saved file in the active sheet as an OLE object,
    ''' then closes the workbook by name and deletes the file.
    ''' </summary>
    Private Sub testGraph()
        With applicationObject
            .Workbooks.Add()

            .Range("D8").Select()
            .ActiveCell.FormulaR1C1 = "1"
            .Range("E8").Select()
            .ActiveCell.FormulaR1C1 = "2"
            .Range("F8").Select()
            .ActiveCell.FormulaR1C1 = "3"
            .Range("D8:F8").Select()

            .Charts.Add()
            .ActiveChart.ChartType = Excel.XlChartType.xlColumnClustered
            .ActiveChart.SetSourceData(Source:=.Sheets("Sheet1").Range("D8:F8"))
            .ActiveChart.Location(Where:=Excel.XlChartLocation.xlLocationAsObject, _
            Name:="Sheet1")

            .ActiveWindow.Visible = False

            Dim sName As Object
            sName = .ActiveWorkbook.FullName
            .ActiveWorkbook.Save()

            Dim tmpFullName As Object
            sName = .ActiveWorkbook.FullName
            tmpFullName = .ActiveWorkbook.Name
            .ActiveWorkbook.Close()

            With .ActiveSheet.OLEObjects
                .Add(Filename:=sName, Link:=False, DisplayAsIcon:=False).Select()
            End With

            .Workbooks(tmpFullName).Close()
            Kill(sName)
        End With
    End Sub

    ''' <summary>
    ''' Hides the form rather than closing it, and calls the same Set_MuxF(2, False) as the Closing
    ''' handler.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Hide()

        Set_MuxF(2, False)
    End Sub

    Private Sub TrackBar1_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar1.Scroll
        Dim ScaleWH2 As Single
        ' The new value is taken relative to the previous one stored in scaleWH.
        ScaleWH2 = CSng(Me.TrackBar1.Value) / scaleWH

        Dim SelObj As Object
        Dim valueObj As Object 'variant
        SelObj = applicationObject.Selection
        Try
            ' The selection must be a COM object; otherwise the type name is shown and nothing is
            ' scaled.
            If SelObj.GetType().Name = "__ComObject" Then
            Else
                MsgBox("error " & SelObj.GetType().Name & " ")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        ' Width and height are scaled by the same factor from the top-left corner, relative to the
        ' current size. Errors are ignored, such as when the selection has no ShapeRange, yet
        ' scaleWH is still updated.
        Try
            valueObj = SelObj.ShapeRange
            valueObj.ScaleWidth(ScaleWH2, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
            valueObj.ScaleHeight(ScaleWH2, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
            valueObj = Nothing
        Catch ex As Exception
        End Try
        SelObj = Nothing
        scaleWH = TrackBar1.Value
    End Sub

    Private Sub Form2_Closed(ByVal sender As Object, ByVal e As System.EventArgs)
        Set_MuxF(2, False)
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Toggles between heights 312 and 64; any other current height goes to 312.
        If Me.Height = 312 Then
            Me.Height = 64
        Else
            Me.Height = 312
        End If
    End Sub

    ''' <summary>
    ''' Works like testGraph, except that it saves with SaveAs in the normal workbook format and
    ''' deletes no file.
    ''' </summary>
    Private Sub Button4_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        With applicationObject
            .Workbooks.Add()

            .Range("D8").Select()
            .ActiveCell.FormulaR1C1 = "1"
            .Range("E8").Select()
            .ActiveCell.FormulaR1C1 = "2"
            .Range("F8").Select()
            .ActiveCell.FormulaR1C1 = "3"
            .Range("D8:F8").Select()

            .Charts.Add()
            .ActiveChart.ChartType = Excel.XlChartType.xlColumnClustered
            .ActiveChart.SetSourceData(Source:=.Sheets("Sheet1").Range("D8:F8"))
            .ActiveChart.Location(Where:=Excel.XlChartLocation.xlLocationAsObject, _
            Name:="Sheet1")

            .ActiveWindow.Visible = False

            Dim sName As Object
            sName = .ActiveWorkbook.FullName
            .ActiveWorkbook.SaveAs(Filename:=.ActiveWorkbook.FullName, _
        FileFormat:=Excel.XlFileFormat.xlWorkbookNormal, Password:="", _
        WriteResPassword:="", ReadOnlyRecommended:=False, CreateBackup:=False, _
        AccessMode:=Excel.XlSaveAsAccessMode.xlNoChange)

            Dim tmpFullName As Object
            sName = .ActiveWorkbook.FullName
            tmpFullName = .ActiveWorkbook.Name
            .Workbooks(tmpFullName).Close()
            With .ActiveSheet.OLEObjects

                .Add(Filename:=sName, Link:=False, DisplayAsIcon:=False).Select()
            End With
            .Workbooks(tmpFullName).Close()
        End With

    End Sub

    ''' <summary>
    ''' Saves the active workbook, or shows a message when none is open.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        With applicationObject
            If Not .ActiveWorkbook Is Nothing Then
                .ActiveWorkbook.Save()
            Else
                MsgBox("nothing")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Creates and saves a new workbook, records its path and name, and closes it. It then embeds
    ''' that file in the active sheet, closes the workbook of that name and deletes the file. The
    ''' file must exist when OLEObjects.Add runs, so deletion comes last.
    ''' </summary>
    Private Sub Button4_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        With applicationObject
            Dim tmpBook As Excel.Workbook
            Dim tmpFullName As String
            Dim tmpBookName As String

            tmpBook = .Workbooks.Add()
            tmpBook.Save()
            tmpFullName = .ActiveWorkbook.FullName
            tmpBookName = .ActiveWorkbook.Name
            tmpBook.Close()

            With .ActiveSheet.OLEObjects
                .Add(Filename:=tmpFullName, Link:=False, DisplayAsIcon:=False).Select()
            End With
            .Workbooks(tmpBookName).Close()
            Kill(tmpFullName)

        End With
    End Sub

    ''' <summary>
    ''' Any close of the form makes the same Set_MuxF(2, False) call as Button2.
    ''' </summary>
    Private Sub Form2_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Set_MuxF(2, False)
    End Sub
End Class
