' Runs a test's steps on one thread with a Windows Forms message loop, as Excel runs the add-in,
' closes each message box that they show and keeps its text. Each test runs in a process of its
' own (tests/run.sh), since the add-in keeps its state in modules.

Friend Module Host
    Friend Const DialogButton As String = "関数グラフ(&U)..."
    Friend ReadOnly Messages As New List(Of String)

    ''' <summary>Runs the steps in a message loop of their own thread, and ends the loop after them.</summary>
    Friend Sub OnUiThread(ByVal steps As Action)
        Dim failure As Exception = Nothing
        Dim loopThread As New Thread(
            Sub()
                Dim boxes As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                AddHandler boxes.Tick, AddressOf CloseMessageBoxes
                Dim start As New System.Windows.Forms.Timer With {.Interval = 1, .Enabled = True}
                AddHandler start.Tick,
                    Sub()
                        start.Stop()
                        Try
                            steps()
                        Catch e As Exception
                            failure = e
                        End Try
                        Application.ExitThread()
                    End Sub
                Application.Run()
            End Sub)
        loopThread.Start()
        loopThread.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub

    ''' <summary>Loads the add-in as Excel does when it starts.</summary>
    Friend Function LoadAddIn(ByVal excelApp As Excel.Application) As Connect
        Dim addIn As New Connect
        addIn.OnConnection(excelApp, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, New Object() {})
        addIn.OnStartupComplete(New Object() {})
        Return addIn
    End Function

    Friend Function InsertMenu(ByVal excelApp As Excel.Application) As CommandBarControls
        Return CType(excelApp.CommandBars("Worksheet Menu Bar").Controls("挿入(&I)"), CommandBarPopup).Controls
    End Function

    Friend Function Captions(ByVal excelApp As Excel.Application) As List(Of String)
        Return InsertMenu(excelApp).Cast(Of CommandBarControl).Select(Function(c) c.Caption).ToList()
    End Function

    Friend Sub ClickMenu(ByVal excelApp As Excel.Application)
        CType(InsertMenu(excelApp)(DialogButton), CommandBarButton).Execute()
    End Sub

    ''' <summary>The graph dialog while it is shown, or Nothing.</summary>
    Friend Function ShownDialog() As Form2
        Return Application.OpenForms.OfType(Of Form2).SingleOrDefault(Function(f) f.Visible)
    End Function

    Friend Function PrivateField(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    ''' <summary>Loads the add-in, opens the graph window from the menu and types text into A1; the messages so far are dropped.</summary>
    Friend Function TypeIntoA1(ByVal text As String) As Excel.Application
        Dim excelApp As New Excel.Application
        LoadAddIn(excelApp)
        ClickMenu(excelApp)
        Messages.Clear()
        excelApp.TypeIntoActiveCell(text)
        Return excelApp
    End Function

    ''' <summary>The cells of a saved book's text, by their R1C1 address.</summary>
    Friend Function SavedCells(ByVal content As String) As Dictionary(Of String, Double)
        Return content.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("R")).
            ToDictionary(Function(l) l.Split(" "c)(0), Function(l) Double.Parse(l.Split(" "c)(1), Globalization.CultureInfo.InvariantCulture))
    End Function
End Module
