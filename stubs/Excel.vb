' Stand-in for Microsoft Excel (Microsoft.Office.Interop.Excel), the host program, which does not
' run here: only what the add-in calls, enough for its jobs to run against books kept in memory.

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum

    Public Enum XlChartType
        xlColumnClustered = 51
        xlXYScatterSmoothNoMarkers = 73
    End Enum

    Public Enum XlChartLocation
        xlLocationAsNewSheet = 1
        xlLocationAsObject = 2
    End Enum

    Public Enum XlRowCol
        xlColumns = 2
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
    End Enum

    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    Public Class Application
        Public Event SheetChange(ByVal Sh As Object, ByVal Target As Range)

        Public ReadOnly CommandBars As New CommandBars
        Public ReadOnly Workbooks As Workbooks
        Public ReadOnly ActiveWindow As New Window
        Public MoveAfterReturn As Boolean = True
        Public MoveAfterReturnDirection As XlDirection = XlDirection.xlDown
        Public ScreenUpdating As Boolean = True
        Public Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic

        ''' <summary>Starts with Book1 and the worksheet menu bar of Japanese Excel.</summary>
        Public Sub New()
            Workbooks = New Workbooks(Me)
            Workbooks.Add()
            Dim bar As New CommandBar With {.Name = "Worksheet Menu Bar"}
            Dim insert As New CommandBarPopup With {.Caption = "挿入(&I)", .Owner = bar.Controls}
            bar.Controls.List.Add(insert)
            For Each caption In {"セル(&E)...", "行(&R)", "列(&C)", "ワークシート(&W)", "グラフ(&H)...", "記号と特殊文字(&S)...", "関数(&F)..."}
                insert.Controls.Add().Caption = caption
            Next
            CommandBars.Bars.Add(bar)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return ActiveWorkbook.Sheets
            End Get
        End Property

        Public ReadOnly Property Charts As Charts
            Get
                Return ActiveWorkbook.Charts
            End Get
        End Property

        Public ReadOnly Property ActiveChart As Chart
            Get
                Return TryCast(ActiveWorkbook.ActiveSheet, Chart)
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return ActiveWorkbook.ActiveCell
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return ActiveWorkbook.Selection
            End Get
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Return ActiveSheet.Range(Cell1, Cell2)
            End Get
        End Property

        ''' <summary>Computes a formula against the active book's names; an Excel error value when it cannot.</summary>
        Public Function Evaluate(ByVal Name As Object) As Object
            Return New Evaluator(ActiveWorkbook.Names).Evaluate(CStr(Name))
        End Function

        ''' <summary>What a user's typing into the active cell and Enter do.</summary>
        Public Sub TypeIntoActiveCell(ByVal Text As String)
            Dim cell = ActiveCell
            ' The text is stored as typed, so digits stay a string and a leading "=" is not
            ' computed. Excel turns typed numbers into numbers and entries starting with "=" into
            ' formulas.
            cell.Value = Text
            If Not MoveAfterReturn Then Return
            Dim row = cell.Row, column = cell.Column
            Select Case MoveAfterReturnDirection
                Case XlDirection.xlDown : row += 1
                Case XlDirection.xlUp : row = Math.Max(1, row - 1)
                Case XlDirection.xlToRight : column += 1
                Case XlDirection.xlToLeft : column = Math.Max(1, column - 1)
            End Select
            cell.Worksheet.Cells(row, column).Select()
        End Sub

        Friend Sub OnSheetChange(ByVal Sh As Object, ByVal Target As Range)
            RaiseEvent SheetChange(Sh, Target)
        End Sub
    End Class

    Public Class Window
        Public Visible As Boolean = True
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application
        Private Made As Integer
        ''' <summary>The open books, the one active last at the end.</summary>
        Friend ReadOnly Order As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            Me.App = app
        End Sub

        Friend ReadOnly Property Active As Workbook
            Get
                Return If(Order.Count = 0, Nothing, Order(Order.Count - 1))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                ' Only a book name is accepted here, and it is compared case-sensitively. Excel
                ' also takes an index number and matches names regardless of case, and it raises a
                ' COM error for a missing book rather than an ArgumentException.
                Dim book = Order.Find(Function(b) b.Name = CStr(Index))
                If book Is Nothing Then Throw New ArgumentException("no book " & CStr(Index))
                Return book
            End Get
        End Property

        ''' <summary>A new active book Book2, Book3, ... holding Sheet1.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Made += 1
            Dim book As New Workbook(App, "Book" & Made)
            Order.Add(book)
            Return book
        End Function

        ''' <summary>Opens a file as a book of its name, behind the active one.</summary>
        Friend Sub Open(ByVal fullName As String)
            Order.Insert(Math.Max(0, Order.Count - 1), New Workbook(App, Path.GetFileName(fullName)) With {.FullName = fullName})
        End Sub
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Public Name As String
        Public FullName As String
        Public ReadOnly Names As New Names
        Public ReadOnly Sheets As New Sheets
        Public ReadOnly Charts As Charts
        Public ActiveSheet As Object
        Public ActiveCell As Range
        Public Selection As Object

        Friend Sub New(ByVal app As Application, ByVal name As String)
            Me.App = app
            Me.Name = name
            FullName = name
            Charts = New Charts(Me)
            Dim sheet As New Worksheet(Me, "Sheet1")
            Sheets.List.Add(sheet)
            ActiveSheet = sheet
            ActiveCell = sheet.Cells(1, 1)
            Selection = ActiveCell
        End Sub

        ''' <summary>Writes the book, in the stand-in's own plain text, to a file named after it in the temp folder.</summary>
        Public Sub Save()
            If Not Path.IsPathRooted(FullName) Then
                Name &= ".xls"
                FullName = Path.Combine(Path.GetTempPath(), Name)
            End If
            Dim text As New Text.StringBuilder
            For Each sheet In Sheets.List
                sheet.Describe(text)
            Next
            File.WriteAllText(FullName, text.ToString())
        End Sub

        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing,
                          Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                          Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing,
                          Optional ByVal AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
            ' SaveAs always throws here, whereas Excel writes the book under the given name and
            ' format.
            Throw New NotImplementedException("SaveAs is named only by code that nothing runs")
        End Sub

        ''' <summary>Closes the book; the book active before it becomes active again.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            ' SaveChanges is ignored and the book is dropped unsaved, where Excel saves it first
            ' when SaveChanges is True.
            App.Workbooks.Order.Remove(Me)
        End Sub
    End Class

    Public Class Names
        Friend ReadOnly List As New List(Of Name)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Name
            Get
                ' Only a 1-based number works here; Excel also accepts a name's text as Index.
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Defines a name, or replaces the one of that name; a number is kept as "=" and the number. As in
        ''' Excel, a name that is not a letter, "_" or "\" followed by letters, digits, "_" and ".", or that
        ''' reads as a cell (R, C, X1, R1C1), fails.
        ''' </summary>
        Public Function Add(Optional ByVal Name As String = Nothing, Optional ByVal RefersToR1C1 As Object = Nothing) As Name
            If Not Regex.IsMatch(Name, "^[\p{L}_\\][\p{L}\p{Nd}_.]*$") OrElse Regex.IsMatch(Name, "^([A-Za-z]{1,3}\d+|[RrCc]|[Rr]\d*[Cc]\d*)$") Then
                Throw New COMException("名前が正しくありません。", -2146827284)
            End If
            Dim found = Find(Name)
            If found Is Nothing Then
                found = New Name With {.Name = Name}
                List.Add(found)
            End If
            found.Value = If(TypeOf RefersToR1C1 Is String, CStr(RefersToR1C1), "=" & Convert.ToString(RefersToR1C1, CultureInfo.InvariantCulture))
            Return found
        End Function

        Friend Function Find(ByVal name As String) As Name
            Return List.Find(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Name
        Public Name As String
        ''' <summary>"=" and what the name refers to.</summary>
        Public Value As String
    End Class

    Public Class Sheets
        Friend ReadOnly List As New List(Of Sheet)

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                ' Lookup is by exact, case-sensitive name and gives Nothing when no sheet matches.
                ' Excel also takes an index number and raises an error for a missing sheet.
                Return List.Find(Function(s) s.Name = CStr(Index))
            End Get
        End Property
    End Class

    ''' <summary>What a worksheet and a chart sheet have in common here.</summary>
    Public MustInherit Class Sheet
        Friend ReadOnly Book As Workbook
        Public Name As String

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            Me.Book = book
            Me.Name = name
        End Sub

        ''' <summary>Writes the sheet as it is saved.</summary>
        Friend MustOverride Sub Describe(ByVal text As Text.StringBuilder)
    End Class

    Public Class Worksheet
        Inherits Sheet
        Public ReadOnly OLEObjects As OLEObjects
        Friend ReadOnly Values As New SortedDictionary(Of Tuple(Of Integer, Integer), Object)

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            MyBase.New(book, name)
            OLEObjects = New OLEObjects(Me)
        End Sub

        Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Get
                Return New Range(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
            End Get
        End Property

        ''' <summary>
        ''' Cell1 must be a Range here; Excel also accepts an address string such as "A1:B2".
        ''' </summary>
        Public ReadOnly Property Range(ByVal Cell1 As Range, Optional ByVal Cell2 As Range = Nothing) As Range
            Get
                If Cell2 Is Nothing Then Cell2 = Cell1
                Return New Range(Me, Cell1.Row, Cell1.Column, Cell2.Row, Cell2.Column)
            End Get
        End Property

        Friend Overrides Sub Describe(ByVal text As Text.StringBuilder)
            text.AppendLine("Worksheet " & Name)
            For Each cell In Values
                text.AppendLine("R" & cell.Key.Item1 & "C" & cell.Key.Item2 & " " & Convert.ToString(cell.Value, CultureInfo.InvariantCulture))
            Next
        End Sub
    End Class

    Public Class Range
        Public ReadOnly Worksheet As Worksheet
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer
        Friend ReadOnly LastRow As Integer
        Friend ReadOnly LastColumn As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer)
            Worksheet = sheet
            Me.Row = row
            Me.Column = column
            Me.LastRow = lastRow
            Me.LastColumn = lastColumn
        End Sub

        ''' <summary>What was entered in the first cell, text or number. Setting it raises SheetChange.</summary>
        Public Property Value As Object
            Get
                Dim content As Object = Nothing
                Worksheet.Values.TryGetValue(Tuple.Create(Row, Column), content)
                Return content
            End Get
            Set(ByVal content As Object)
                Worksheet.Values(Tuple.Create(Row, Column)) = content
                Worksheet.Book.App.OnSheetChange(Worksheet, Me)
            End Set
        End Property

        Public Property Formula As Object
            Get
                ' Value, Formula, FormulaLocal and FormulaR1C1 all read and write the same stored
                ' object, so a formula is never computed or converted between notations. In Excel,
                ' Value gives the formula's result.
                Return Value
            End Get
            Set(ByVal content As Object)
                Value = content
            End Set
        End Property

        Public Property FormulaLocal As Object
            Get
                Return Value
            End Get
            Set(ByVal content As Object)
                Value = content
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                Return Value
            End Get
            Set(ByVal content As Object)
                Value = content
            End Set
        End Property

        ''' <summary>Makes this range the Selection and its first cell the ActiveCell.</summary>
        Public Function [Select]() As Object
            Worksheet.Book.ActiveSheet = Worksheet
            Worksheet.Book.Selection = Me
            Worksheet.Book.ActiveCell = Worksheet.Cells(Row, Column)
            Return True
        End Function

        Friend Function Address() As String
            Return "=" & Worksheet.Name & "!R" & Row & "C" & Column & ":R" & LastRow & "C" & LastColumn
        End Function
    End Class

    Public Class Charts
        Private ReadOnly Book As Workbook

        Friend Sub New(ByVal book As Workbook)
            Me.Book = book
        End Sub

        ''' <summary>Puts a new chart sheet into the book and makes it active.</summary>
        Public Function Add() As Chart
            Dim chart As New Chart(Book, "Chart" & (Book.Sheets.List.FindAll(Function(s) TypeOf s Is Chart).Count + 1))
            ' The chart sheet is appended after all sheets; Excel's Charts.Add without arguments
            ' puts it before the active sheet.
            Book.Sheets.List.Add(chart)
            Book.ActiveSheet = chart
            Return chart
        End Function
    End Class

    Public Class Chart
        Inherits Sheet
        Public ChartType As XlChartType
        Public HasTitle As Boolean
        Public ReadOnly ChartTitle As New ChartTitle
        Private ReadOnly SeriesList As New List(Of Series)
        Private ReadOnly AxisList() As Axis = {New Axis, New Axis}

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            MyBase.New(book, name)
        End Sub

        ''' <summary>One series for each column of Source after the first, which holds the X values.</summary>
        Public Sub SetSourceData(ByVal Source As Range, Optional ByVal PlotBy As Object = Nothing)
            ' PlotBy is ignored: Source is always split by columns, with the first column as X
            ' values.
            SeriesList.Clear()
            Dim xValues = New Range(Source.Worksheet, Source.Row, Source.Column, Source.LastRow, Source.Column).Address()
            For column = Source.Column + 1 To Source.LastColumn
                SeriesList.Add(New Series With {.Name = "系列" & (SeriesList.Count + 1), .XValues = xValues,
                    .Values = New Range(Source.Worksheet, Source.Row, column, Source.LastRow, column).Address()})
            Next
        End Sub

        Public Function SeriesCollection(ByVal Index As Object) As Series
            Return SeriesList(CInt(Index) - 1)
        End Function

        ''' <summary>A chart made by Charts.Add is a chart sheet already, as xlLocationAsNewSheet asks.</summary>
        Public Sub Location(ByVal Where As XlChartLocation, Optional ByVal Name As Object = Nothing)
        End Sub

        Public Function Axes(ByVal Type As XlAxisType, Optional ByVal AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Axis
            ' AxisGroup is ignored, and only xlCategory and xlValue map to an axis.
            Return AxisList(Type - 1)
        End Function

        Friend Overrides Sub Describe(ByVal text As Text.StringBuilder)
            text.AppendLine("Chart " & Name & " type " & CInt(ChartType))
            If HasTitle Then text.AppendLine("Title " & ChartTitle.Characters.Text)
            If AxisList(0).HasTitle Then text.AppendLine("X axis title " & AxisList(0).AxisTitle.Characters.Text)
            If AxisList(1).HasTitle Then text.AppendLine("Y axis title " & AxisList(1).AxisTitle.Characters.Text)
            For Each s In SeriesList
                text.AppendLine("Series " & s.Name & " X " & CStr(s.XValues) & " Y " & CStr(s.Values))
            Next
        End Sub
    End Class

    Public Class Series
        Public Name As String
        Public XValues As Object
        Public Values As Object
    End Class

    Public Class Axis
        Public HasTitle As Boolean
        Public ReadOnly AxisTitle As New ChartTitle
    End Class

    Public Class ChartTitle
        Public ReadOnly Characters As New Characters
    End Class

    Public Class Characters
        Public Text As String
    End Class

    Public Class OLEObjects
        Implements IEnumerable
        Private ReadOnly Sheet As Worksheet
        Friend ReadOnly List As New List(Of __ComObject)

        Friend Sub New(ByVal sheet As Worksheet)
            Me.Sheet = sheet
        End Sub

        ''' <summary>
        ''' Embeds a copy of the file's content; fails when the file is missing. As Excel does with a
        ''' workbook file, it also opens the file as a book, not made active.
        ''' </summary>
        Public Function Add(Optional ByVal Filename As Object = Nothing, Optional ByVal Link As Object = False, Optional ByVal DisplayAsIcon As Object = False) As __ComObject
            ' Link and DisplayAsIcon are ignored and the file is read as text, where Excel embeds
            ' or links the file's object.
            Dim embedded As New __ComObject(Sheet.Book, File.ReadAllText(CStr(Filename)))
            Sheet.Book.App.Workbooks.Open(CStr(Filename))
            List.Add(embedded)
            Return embedded
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' An object embedded in a sheet. Excel hands out its objects as System.__ComObject, and the
    ''' add-in looks for that type name, so this class bears it.
    ''' </summary>
    Public Class __ComObject
        Private ReadOnly Book As Workbook
        Public ReadOnly Content As String
        Public Width As Double = 288
        Public Height As Double = 216

        Friend Sub New(ByVal book As Workbook, ByVal content As String)
            Me.Book = book
            Me.Content = content
        End Sub

        Public Function [Select]() As Object
            Book.Selection = Me
            Return True
        End Function

        Public ReadOnly Property ShapeRange As __ComObject
            Get
                Return Me
            End Get
        End Property

        Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal Scale As Object = Nothing)
            ' RelativeToOriginalSize and Scale are ignored here and in ScaleHeight: Factor always
            ' multiplies the current size, where Excel with msoTrue scales from the original size.
            Width *= Factor
        End Sub

        Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal Scale As Object = Nothing)
            Height *= Factor
        End Sub
    End Class

End Namespace
