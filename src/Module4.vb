' Builds an Excel XY scatter chart of one or more functions and embeds it into the caller's sheet.
' SetAppObjM4 must run first, because it stores the Excel application and the title texts in
' module fields that GraphDrowS reads. GraphDrowS copies the active workbook's defined names into
' a scratch workbook. It then tabulates x and y values by repeatedly redefining a name to the
' current x and evaluating the formulas, and charts the table on a new chart sheet. The scratch
' workbook is then saved, closed, embedded as an OLE object in the sheet that becomes active, and
' deleted from disk, and the embedded object is shrunk to half size.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Module Module4
	
    ''' <summary>
    ''' Late-bound Excel Application object; every call in GraphDrowS goes through it, so
    ''' SetAppObjM4 has to set it beforehand.
    ''' </summary>
    Private applicationObject As Object
    ''' <summary>
    ''' An empty string leaves the matching chart or axis title switched off.
    ''' </summary>
    Private ChartTitle, AxisTitleCategory, AxisTitleValue As String

    '''<summary>
    ''' グラフ描画設定
    ''' </summary>
    ''' <param name="inObj">アプリケーションオブジェクト</param>
    ''' <param name="pChartTitle">チャートタイトル</param>
    ''' <param name="pAxisTitleCategory">項目軸名</param>
    ''' <param name="pAxisTitleValue">数値軸名</param>
    Sub SetAppObjM4(ByVal inObj As Object, ByVal pChartTitle As String, ByVal pAxisTitleCategory As String, ByVal pAxisTitleValue As String)
        applicationObject = inObj
        ChartTitle = pChartTitle
        AxisTitleCategory = pAxisTitleCategory
        AxisTitleValue = pAxisTitleValue
    End Sub


    '''<summary>
    ''' グラフ描画処理
    ''' </summary>
    ''' <param name="FFCount">関数数</param>
    ''' <param name="XStr">X値式</param>
    ''' <param name="YStr">Y値式</param>
    ''' <param name="XYName">関数名</param>
    ''' <param name="CalcStr">計算用変数</param>
    ''' <param name="MinV">描画開始値</param>
    ''' <param name="MaxV">描画終了値</param>
    ''' <param name="StepV">ステップ間隔</param>
    Sub GraphDrowS(ByRef FFCount As Integer, ByRef XStr() As String, ByRef YStr() As String, ByRef XYName() As String, ByRef xyformula() As Boolean, ByRef CalcStr As String, ByRef MinV As Decimal, ByRef MaxV As Decimal, ByRef StepV As Decimal)

        Dim bWS As Excel.Workbook
        Dim i, j, l As Integer
        Dim bookname, oldbookname As String

        Dim namecount As Integer
        Dim rnames As Object
        Dim SheetObj As Object
        Dim SerCol As Object

        Dim Sheettemp As String
        Dim CellCount As Integer
        Dim nameary(1), refersary(1) As String

        Dim xstart As Decimal
        Sheettemp = "Sheet1"
        ' Number of steps, rounded to an integer; the table gets CellCount + 1 rows. For example,
        ' MinV 0, MaxV 1 and StepV 0.1 give 10 steps, with x = 0, 0.1, ..., 1.0 in rows 1 to 11. A
        ' StepV of zero throws here, before any workbook is touched.
        CellCount = Convert.ToInt32((MaxV - MinV) / StepV)

        With applicationObject
            namecount = .ActiveWorkbook.Names.Count
            ' Both arrays are used from index 1 to namecount; element 0 stays unused, and zero
            ' names simply skip both loops.
            ReDim nameary(namecount)
            ReDim refersary(namecount)
            ' Names are read before Workbooks.Add, because the added workbook becomes the active
            ' one.
            Try
                rnames = .ActiveWorkbook.Names
                For j = 1 To namecount
                    nameary(j) = rnames.Item(j).Name
                    refersary(j) = rnames.Item(j).Value
                Next
            Catch ex As Exception
                MsgBox("名前の取得でエラーがありました")
                Exit Sub
            End Try

            .ScreenUpdating = False

            bWS = .Workbooks.Add
            bookname = bWS.Name
            '名前の複製
            Try
                ' Recreating the names in the new workbook lets XStr and YStr formulas that use
                ' them evaluate there. rnames keeps pointing at these Names and is reused for
                ' CalcStr in the loop.
                rnames = .ActiveWorkbook.Names
                For j = 1 To namecount
                    rnames.Add(Name:=nameary(j), RefersToR1C1:=refersary(j))
                Next
            Catch ex As Exception
                MsgBox("名前の複製でエラーがありました")
                bWS.Close(SaveChanges:=False)
                .ScreenUpdating = True
                Exit Sub
            End Try

            ReDim nameary(1)
            ReDim refersary(1)
            SheetObj = .Sheets(Sheettemp)

            xstart = MinV
            Try
                ' Manual calculation stops Excel from recalculating on every cell write. It is
                ' restored after the loop and in the error path.
                applicationObject.Calculation = Excel.XlCalculation.xlCalculationManual
                For j = 0 To CellCount
                    ' Redefining the CalcStr name as the current x makes each Evaluate below see
                    ' that x.
                    rnames.Add(Name:=CalcStr, RefersToR1C1:=xstart)
                    l = j + 1
                    SheetObj.Cells(l, 1).Value = xstart

                    ' Function i uses column 2i for x and column 2i+1 for y; for example, i = 2
                    ' uses columns 4 and 5. When xyformula(i) is True, x comes from XStr(i);
                    ' otherwise x is the stepped value itself.
                    For i = 1 To FFCount
                        If xyformula(i) = True Then
                            SheetObj.Cells(l, i + i).Value = applicationObject.Evaluate(XStr(i))
                        Else
                            SheetObj.Cells(l, i + i).Value = xstart
                        End If

                        SheetObj.Cells(l, i + i + 1).Value = applicationObject.Evaluate(YStr(i))

                    Next
                    xstart += StepV
                Next

                '大きな表のデータ範囲の設定
                SheetObj.Range(SheetObj.Cells(1, 1), SheetObj.Cells(CellCount + 1, FFCount + 1)).Select()

                applicationObject.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            Catch ex As Exception
                MsgBox(ex.ToString)
                bWS.Close(SaveChanges:=False)
                applicationObject.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                .ScreenUpdating = True
                Exit Sub
            End Try

            SheetObj = Nothing

            .Charts.Add()
            Dim chartapp = .ActiveChart
            chartapp.ChartType = Excel.XlChartType.xlXYScatterSmoothNoMarkers

            chartapp.SetSourceData(Source:=applicationObject.Sheets(Sheettemp).Range(applicationObject.Sheets(Sheettemp).Cells(1, 1), applicationObject.Sheets(Sheettemp).Cells(CellCount, FFCount + 1)), PlotBy:=Excel.XlRowCol.xlColumns)

            For i = 1 To FFCount

                ' Each series gets explicit R1C1 ranges. With CellCount 10 and i = 2, XValues
                ' becomes =Sheet1!R1C4:R11C4 and Values becomes =Sheet1!R1C5:R11C5. A failure only
                ' shows a message, and the loop moves on to the next series.
                SerCol = chartapp.SeriesCollection(i)
                Try
                    SerCol.Name = XYName(i)
                    SerCol.XValues = "=" & Sheettemp & "!R1C" & i * 2 & ":R" & CellCount + 1 & "C" & i * 2
                    SerCol.Values = "=" & Sheettemp & "!R1C" & i * 2 + 1 & ":R" & CellCount + 1 & "C" & i * 2 + 1
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
                SerCol = Nothing

            Next

            chartapp.Location(Where:=Excel.XlChartLocation.xlLocationAsNewSheet)
            If ChartTitle.Length > 0 Then
                chartapp.HasTitle = True
                chartapp.ChartTitle.Characters.Text = ChartTitle
            Else
                chartapp.HasTitle = False
            End If

            Dim Axisx, Axisy As Object
            Axisx = chartapp.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)
            If AxisTitleCategory.Length > 0 Then
                Axisx.HasTitle = True
                Axisx.AxisTitle.Characters.Text = AxisTitleCategory
            Else
                Axisx.HasTitle = False
            End If
            Axisx = Nothing

            Axisy = chartapp.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
            If AxisTitleValue.Length > 0 Then
                Axisy.HasTitle = True
                Axisy.AxisTitle.Characters.Text = AxisTitleValue
            Else
                Axisy.HasTitle = False
            End If
            Axisy = Nothing

            chartapp = Nothing

            Try
                bWS.Save()
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try

            ' The saved scratch file's full path is kept so the file can be embedded and later
            ' deleted.
            oldbookname = .ActiveWorkbook.FullName
            bookname = .ActiveWorkbook.Name
            .ActiveWorkbook.Close()
            Try
                ' Embeds a copy of the saved workbook (Link False) into whichever sheet is active
                ' once the scratch workbook is closed. Selecting it lets the scaling after End
                ' With act on it.
                .ActiveSheet.OLEObjects.Add(Filename:=oldbookname, Link:=False, DisplayAsIcon:=False).Select()
            Catch ex As Exception
                MsgBox(ex.ToString)
                .ScreenUpdating = True
                Exit Sub
            End Try
            .Workbooks(bookname).Close()
            ' Deletes the scratch file from disk; the embedded object holds its own copy because
            ' it was not linked.
            Kill(oldbookname)
            .ScreenUpdating = True
        End With

        ' Scales the selected object to half its width and height, keeping its top-left corner
        ' fixed.
        SerCol = applicationObject.Selection.ShapeRange
        SerCol.ScaleWidth(0.5, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
        SerCol.ScaleHeight(0.5, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
        SerCol = Nothing


        bWS = Nothing

    End Sub
End Module
