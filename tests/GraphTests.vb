
Public Class GraphTests

    <Fact> Public Sub MenuOpensOneGraphWindowAtATime()
        OnUiThread(
            Sub()
                Dim excelApp As New Excel.Application
                LoadAddIn(excelApp)
                ClickMenu(excelApp)
                Assert.Equal("", PrivateField(ShownDialog(), "SelectStr"))
                ClickMenu(excelApp)
                ' A second click while Form4 is open must not open another; after it is closed, a
                ' click opens one again.
                Assert.Single(Application.OpenForms.OfType(Of ExcelFunctionGraph1.Form4))

                Application.OpenForms.OfType(Of ExcelFunctionGraph1.Form4).Single().Close()
                Assert.Empty(Application.OpenForms.OfType(Of ExcelFunctionGraph1.Form4))
                ClickMenu(excelApp)
                Assert.Single(Application.OpenForms.OfType(Of ExcelFunctionGraph1.Form4))
            End Sub)
    End Sub

    <Fact> Public Sub WatcherShowsTheDialogForGraphTextOnly()
        OnUiThread(
            Sub()
                Dim excelApp = TypeIntoA1("")
                ShownDialog().Button2.PerformClick()
                ' Each text is close to graph text but not read as it: a leading "=", another
                ' function name, a missing ")" and an unbalanced "(" or "[" must all leave the
                ' dialog hidden.
                For Each typed In {"=graph(x)", "plot(x,{x,0,1})", "graph(x,{x,0,1}", "graph((x,{x,0,1})", "graph([x,{x,0,1})"}
                    excelApp.TypeIntoActiveCell(typed)
                    Assert.Null(ShownDialog())
                Next
                excelApp.ActiveWorkbook.Sheets("Sheet1").Cells(1, 1).Select()
                excelApp.TypeIntoActiveCell("graph(x^2,{x,-2,2,0.5})")
                Dim dialog = ShownDialog()
                Assert.Equal("graph(x^2,{x,-2,2,0.5})", PrivateField(dialog, "SelectStr"))
                ' With A1 selected again, the dialog keeps the typed text and the cell's row and
                ' column, both 1.
                Assert.Equal({1, 1}, {PrivateField(dialog, "PRow"), PrivateField(dialog, "PColumn")})
            End Sub)
    End Sub

    Private Shared Function Embedded(ByVal excelApp As Excel.Application) As List(Of Excel.__ComObject)
        Return CType(excelApp.ActiveSheet.OLEObjects, IEnumerable).Cast(Of Excel.__ComObject).ToList()
    End Function

    ''' <summary>
    ''' Compares columns 1 to n of one row, to 10 decimal places, with keys built as "R2C3".
    ''' </summary>
    Private Shared Sub AssertRow(ByVal cells As Dictionary(Of String, Double), ByVal row As Integer, ByVal ParamArray expected() As Double)
        For column = 1 To expected.Length
            Assert.Equal(expected(column - 1), cells("R" & row & "C" & column), 10)
        Next
    End Sub

    <Fact> Public Sub GraphButtonEmbedsTheChartBookAtHalfSize()
        OnUiThread(
            Sub()
                Dim excelApp = TypeIntoA1("graph(x^2,{x,-2,2,0.5})")
                Dim userBook = excelApp.ActiveWorkbook
                ShownDialog().Button1.PerformClick()

                Assert.Same(userBook, excelApp.ActiveWorkbook)
                Assert.Throws(Of ArgumentException)(Function() excelApp.Workbooks("Book2.xls"))
                Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "Book2.xls")))
                Dim drawn = Embedded(excelApp).Single()
                ' 144 by 108 is half of the 288 by 216 base that the slider test scales by 75% and
                ' 60%.
                Assert.Equal({144.0, 108.0}, {drawn.Width, drawn.Height})
                Dim cells = SavedCells(drawn.Content)
                ' x runs from -2 to 2 in steps of 0.5, so 9 rows; each row holds x twice and then
                ' x², so 27 cells; row 1 gives -2.5 + 0.5 = -2.
                Assert.Equal(27, cells.Count)
                For row = 1 To 9
                    Dim x = -2.5 + row * 0.5
                    AssertRow(cells, row, x, x, x * x)
                Next
                Assert.Contains("Chart Chart1 type 73", drawn.Content)
                Assert.Contains("Series x^2 X =Sheet1!R1C2:R9C2 Y =Sheet1!R1C3:R9C3", drawn.Content)
                ' With the three text boxes empty, no title of any kind is written.
                Assert.DoesNotContain("title", drawn.Content.ToLower())
                Assert.Empty(Messages)

                ' The watcher is hooked again: new graph text shows the closed dialog.
                ShownDialog().Button2.PerformClick()
                excelApp.TypeIntoActiveCell("graph(x,{x,0,1})")
                Assert.NotNull(ShownDialog())

                ' Excel takes no name R for the variable: the failure is shown, and Excel is left
                ' as it was, with no temporary book open.
                excelApp.TypeIntoActiveCell("graph(r^2,{r,0,1})")
                ShownDialog().Button1.PerformClick()
                Assert.Contains("名前が正しくありません。", Messages.Single())
                Assert.Same(userBook, excelApp.ActiveWorkbook)
                Assert.Throws(Of ArgumentException)(Function() excelApp.Workbooks("Book3"))
                Assert.True(excelApp.ScreenUpdating)
                Assert.Equal(Excel.XlCalculation.xlCalculationAutomatic, excelApp.Calculation)
            End Sub)
    End Sub

    ''' <summary>Types text into the active cell, clicks グラフ and gives what the new object holds.</summary>
    Private Shared Function Draw(ByVal excelApp As Excel.Application, ByVal text As String) As String
        excelApp.TypeIntoActiveCell(text)
        ShownDialog().Button1.PerformClick()
        Assert.Empty(Messages)
        Return Embedded(excelApp).Last().Content
    End Function

    <Fact> Public Sub GraphButtonDrawsEachFormTheParserReads()
        OnUiThread(
            Sub()
                Dim excelApp = TypeIntoA1("")
                Dim dialog = ShownDialog()
                dialog.TextBox1.Text = "タイトル"
                dialog.TextBox2.Text = "横"
                dialog.TextBox3.Text = "縦"
                ' Several functions, and no step: a third of the screen's working width sets it.
                Dim drawn = Draw(excelApp, "graph({sin(x),cos(x)},{x,0,6.28})")
                Dim third = Screen.PrimaryScreen.WorkingArea.Width / 3D
                ' With no step, a third of the working width sets the point count: a width of 1920
                ' gives a third of 640, so 641 rows and a step of 6.28/640; Convert.ToInt32 rounds
                ' a fractional third.
                Dim rows = Convert.ToInt32(third) + 1
                Dim cells = SavedCells(drawn)
                ' Five columns per row: x, then x and sin(x), then x and cos(x), one pair per
                ' series.
                Assert.Equal(rows * 5, cells.Count)
                Assert.Equal(6.28 / third, cells("R2C1"), 10)
                For row = 1 To rows
                    Dim x = cells("R" & row & "C1")
                    AssertRow(cells, row, x, x, Math.Sin(x), x, Math.Cos(x))
                Next
                Assert.Contains("Series sin(x) X =Sheet1!R1C2:R" & rows & "C2 Y =Sheet1!R1C3:R" & rows & "C3", drawn)
                Assert.Contains("Series cos(x) X =Sheet1!R1C4:R" & rows & "C4 Y =Sheet1!R1C5:R" & rows & "C5", drawn)
                ' TextBox1, TextBox2 and TextBox3 become the chart title and the X and Y axis
                ' titles, in that order.
                Assert.Contains("Title タイトル" & vbLf & "X axis title 横" & vbLf & "Y axis title 縦", drawn)

                ' A bracketed [x,y] pair.
                cells = SavedCells(Draw(excelApp, "graph([cos(t),sin(t)],{t,0,6.28,1.57})"))
                ' From 0 to 6.28 by 1.57 gives 5 rows, t = 0, 1.57, 3.14, 4.71, 6.28; after t in
                ' column 1, the pair gives one series of cos(t) against sin(t).
                For row = 1 To 5
                    Dim t = (row - 1) * 1.57
                    AssertRow(cells, row, t, Math.Cos(t), Math.Sin(t))
                Next

                ' A bound given as a formula.
                cells = SavedCells(Draw(excelApp, "graph(x,{x,0,2*PI()})"))
                ' The upper bound is evaluated, so the step is 2π divided by the same third.
                Assert.Equal(2 * Math.PI / third, cells("R2C1"), 10)

                ' A name defined in the user's book.
                excelApp.ActiveWorkbook.Names.Add(Name:="a", RefersToR1C1:=2)
                cells = SavedCells(Draw(excelApp, "graph(a*x,{x,0,1,0.5})"))
                For row = 1 To 3
                    ' With a set to 2, x = 0, 0.5, 1 gives a*x = 0, 1, 2.
                    AssertRow(cells, row, (row - 1) * 0.5, (row - 1) * 0.5, (row - 1) * 1.0)
                Next
                ' Four draws, four objects: each draw adds one and leaves the earlier ones.
                Assert.Equal(4, Embedded(excelApp).Count)
            End Sub)
    End Sub

    <Fact> Public Sub GraphButtonDrawsTheActiveCellOnceItHasMoved()
        OnUiThread(
            Sub()
                Dim excelApp As New Excel.Application
                Dim earlier = excelApp.ActiveWorkbook.Sheets("Sheet1").Cells(3, 3)
                earlier.Value = "graph(x,{x,0,1})"
                LoadAddIn(excelApp)
                ClickMenu(excelApp)
                excelApp.TypeIntoActiveCell("graph(x^2,{x,-2,2,0.5})")
                earlier.Select()
                ' The dialog was shown by the x^2 text, but the click draws the cell active at
                ' that moment, C3, so the series is x.
                ShownDialog().Button1.PerformClick()
                Assert.Contains("Series x X", Embedded(excelApp).Single().Content)
            End Sub)
    End Sub

    <Fact> Public Sub GraphButtonRefusesARangeWithOneComma()
        OnUiThread(
            Sub()
                Dim excelApp = TypeIntoA1("graph(x,{x,0})")
                Dim dialog = ShownDialog()
                dialog.Button1.PerformClick()
                ' A range with one comma gets this message and no object, and the button stays
                ' usable for another try.
                Assert.Equal({"範囲の設定ミス 1"}, Messages)
                Assert.Empty(Embedded(excelApp))
                Assert.True(dialog.Button1.Enabled)
            End Sub)
    End Sub

    <Fact> Public Sub SliderScalesTheSelectedObject()
        OnUiThread(
            Sub()
                Dim excelApp = TypeIntoA1("graph(x^2,{x,-2,2,0.5})")
                Dim dialog = ShownDialog()
                dialog.Button1.PerformClick()
                Dim drawn = Embedded(excelApp).Single()
                ' OnScroll is protected; invoking it raises Scroll as a drag does, which setting
                ' Value alone does not.
                Dim scroll = GetType(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance)
                dialog.TrackBar1.Value = 75
                scroll.Invoke(dialog.TrackBar1, {EventArgs.Empty})
                Assert.Equal({216.0, 162.0}, {drawn.Width, drawn.Height})
                dialog.TrackBar1.Value = 60
                scroll.Invoke(dialog.TrackBar1, {EventArgs.Empty})
                ' 60% of 288 by 216 is 172.8 by 129.6, compared to 4 places since the sizes are
                ' floating point.
                Assert.Equal(172.8, drawn.Width, 4)
                Assert.Equal(129.6, drawn.Height, 4)
            End Sub)
    End Sub

    <Fact> Public Sub ExpandButtonSwitchesTheDialogHeight()
        OnUiThread(
            Sub()
                TypeIntoA1("")
                ' The first load of a new machine lets the dialog expand.
                Dim dialog = ShownDialog()
                dialog.Button3.PerformClick()
                ' The first click gives the tall 312 and the next the short 64.
                Assert.Equal(312, dialog.Height)
                dialog.Button3.PerformClick()
                Assert.Equal(64, dialog.Height)
            End Sub)
    End Sub

    <Fact> Public Sub FindXHiSkipsOnlyWhatParenthesesEnclose()
        ' The "+" at place 3 is inside parentheses and skipped, so the 1-based result is the "+"
        ' at 6.
        Assert.Equal(6, ExcelFunctionGraph1.FindXHi("+", "(a+b)+c", 1))
        ' The unclosed "(" met while looking for "+" does not hide the "-" before it.
        Assert.Equal(2, ExcelFunctionGraph1.FindXHi("+-", "a-b(c", 1))
    End Sub

    <Fact> Public Sub CloseButtonHidesTheDialogUntilNextGraphText()
        OnUiThread(
            Sub()
                Dim excelApp = TypeIntoA1("")
                ShownDialog().Button2.PerformClick()
                Assert.Null(ShownDialog())
                ' Closing the dialog leaves Get_MuxF(2) False until graph text is typed again.
                Assert.False(ExcelFunctionGraph1.Get_MuxF(2))
                excelApp.TypeIntoActiveCell("graph(x,{x,0,1})")
                Assert.NotNull(ShownDialog())
            End Sub)
    End Sub
End Class
