
''' <summary>
''' Checks the values the add-in keeps under the Data key of the current user's registry and how
''' they govern the dialog's expand button. With neither value present, a load writes TrialMarker
''' and today's encoded date, leaves no user name and enables Button3; with values written
''' beforehand, each load yields the user name of its case and disables the button.
''' </summary>
Public Class TrialTests
    Private Const Data As String = "HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\"
    Private Const TrialMarker As String = "PXDW&ES"

    <Fact> Public Sub FirstLoadStartsTheTrialAndLetsTheDialogExpand()
        OnUiThread(
            Sub()
                Dim excelApp As New Excel.Application
                Dim shell = CreateObject("WScript.Shell")
                Assert.ThrowsAny(Of Exception)(Function() shell.RegRead(Data & "DOC949"))
                LoadAddIn(excelApp)
                Assert.Equal(TrialMarker, shell.RegRead(Data & "DOC949"))
                Assert.Equal(Now.Date, DecodeABCDate(shell.RegRead(Data & "DOC948")))
                Assert.Null(GetUserName())
                ClickMenu(excelApp)
                Assert.True(ShownDialog().Button3.Enabled)
            End Sub)
    End Sub

    <Fact> Public Sub LaterLoadsKeepTheDialogFromExpanding()
        OnUiThread(
            Sub()
                Dim shell = CreateObject("WScript.Shell")
                ' A date 14 days back gives "tryuser" and 15 days back "tryover"; the first value
                ' "someone" gives "ErrorUser" whether the second is short or 85 characters long.
                Dim cases = {Tuple.Create(TrialMarker, EncodeDateABC(Now.Date.AddDays(-14)), "tryuser"),
                             Tuple.Create(TrialMarker, EncodeDateABC(Now.Date.AddDays(-15)), "tryover"),
                             Tuple.Create("someone", "ABC", "ErrorUser"),
                             Tuple.Create("someone", New String("7"c, 85), "ErrorUser")}
                Try
                    For Each c In cases
                        shell.RegWrite(Data & "DOC949", c.Item1, "REG_SZ")
                        shell.RegWrite(Data & "DOC948", c.Item2, "REG_SZ")
                        LoadAddIn(New Excel.Application)
                        Assert.Equal(c.Item3, GetUserName())
                        Using dialog As New Form2
                            dialog.Show()
                            Assert.False(dialog.Button3.Enabled)
                        End Using
                    Next
                Finally
                    ' Opened writable so both values can be deleted, even after a failed
                    ' assertion, and later runs start with neither.
                    Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\LANLARO\ExcelFunctionGraph\DATA628", True)
                        key.DeleteValue("DOC949")
                        key.DeleteValue("DOC948")
                    End Using
                End Try
            End Sub)
    End Sub
End Class
