' Does Excel's part for the add-in: starts it as Excel does, carries out the user's actions read
' from standard input, one a line, and unloads it at the end of input, printing the Insert menu,
' the active cell and the sheet's embedded objects after each step.

Module Program
    Private ReadOnly excelApp As New Excel.Application
    Private ReadOnly addIn As New ExcelFunctionGraph1.Connect
    Private custom As Array = New Object() {}

    Sub Main()
        Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        Console.InputEncoding = New System.Text.UTF8Encoding(False)
        ' A message box is printed and closed, so that the run goes on without a desktop.
        Dim boxes As New System.Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
        AddHandler boxes.Tick, AddressOf CloseMessageBoxes
        Dim ui As New Control
        ui.CreateControl()

        addIn.OnConnection(excelApp, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addIn.OnStartupComplete(custom)
        Report()

        Dim reader As New Thread(
            Sub()
                Dim line = Console.ReadLine()
                While line IsNot Nothing
                    Dim action = line
                    ui.Invoke(New MethodInvoker(Sub() Act(action)))
                    line = Console.ReadLine()
                End While
                ui.Invoke(New MethodInvoker(AddressOf Unload))
            End Sub)
        reader.IsBackground = True
        reader.Start()
        Application.Run()
    End Sub

    Private Function InsertMenu() As CommandBarControls
        Return CType(excelApp.CommandBars("Worksheet Menu Bar").Controls("挿入(&I)"), CommandBarPopup).Controls
    End Function

    ''' <summary>"menu" clicks the add-in's button; other text is typed into the active cell.</summary>
    Private Sub Act(ByVal line As String)
        If line = "menu" Then
            CType(InsertMenu()("関数グラフ(&U)..."), CommandBarButton).Execute()
        ElseIf line <> "" Then
            excelApp.TypeIntoActiveCell(line)
        End If
        Report()
    End Sub

    Private Sub Unload()
        addIn.OnBeginShutdown(custom)
        addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Report()
        Application.Exit()
    End Sub

    Private Sub Report()
        Dim captions As New List(Of String)
        For Each control As CommandBarControl In InsertMenu()
            captions.Add(control.Caption)
        Next
        Console.WriteLine("Insert menu: " & String.Join(" | ", captions))
        Dim cell = excelApp.ActiveCell
        Console.WriteLine("Active cell: " & Chr(64 + cell.Column) & cell.Row)
        For Each embedded As Excel.__ComObject In excelApp.ActiveSheet.OLEObjects
            Console.WriteLine("Embedded object, width " & embedded.Width.ToString("0.##") & ", height " & embedded.Height.ToString("0.##") & ":")
            Console.WriteLine("    " & embedded.Content.TrimEnd().Replace(vbLf, vbLf & "    "))
        Next
    End Sub

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Console.WriteLine("Message box: " & CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub
End Module
