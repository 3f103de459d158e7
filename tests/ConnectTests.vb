
Public Class ConnectTests

    <Fact> Public Sub LoadingAddsOneButtonAfterTheChartItem()
        OnUiThread(
            Sub()
                Dim excelApp As New Excel.Application
                LoadAddIn(excelApp)
                Dim menu = Captions(excelApp)
                ' The button must sit just after the chart item: if that item is at place 3 of the
                ' captions, the button is at 4.
                Assert.Equal(menu.IndexOf("グラフ(&H)...") + 1, menu.IndexOf(DialogButton))
                Assert.Equal("!<ExcelFunctionGraph1.Connect>", InsertMenu(excelApp)(DialogButton).OnAction)
                ' Under Mono the icon conversion fails first, and says so.
                Assert.Contains(Messages, Function(m) m.Contains("NotImplementedException"))

                ' A second load into the same Excel must still leave exactly one button with that
                ' caption.
                LoadAddIn(excelApp)
                Assert.Single(Captions(excelApp), DialogButton)
            End Sub)
    End Sub

    <Fact> Public Sub LoadingIntoAnUnexpectedMenuAddsNoButton()
        OnUiThread(
            Sub()
                Dim excelApp As New Excel.Application
                InsertMenu(excelApp)("グラフ(&H)...").Delete()
                LoadAddIn(excelApp)
                Assert.DoesNotContain(DialogButton, Captions(excelApp))
                Assert.Contains("メニューが追加できません(理由：メニューの構成が予想外)", Messages)
            End Sub)
    End Sub

    <Fact> Public Sub UnloadingRemovesTheButtonAndClosesTheDialog()
        OnUiThread(
            Sub()
                Dim excelApp As New Excel.Application
                Dim addIn = LoadAddIn(excelApp)
                ClickMenu(excelApp)
                Assert.NotNull(ShownDialog())

                ' On host shutdown Excel calls OnBeginShutdown itself, so OnDisconnection leaves both.
                addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, New Object() {})
                Assert.Contains(DialogButton, Captions(excelApp))
                Assert.NotNull(ShownDialog())

                addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_UserClosed, New Object() {})
                Assert.DoesNotContain(DialogButton, Captions(excelApp))
                Assert.Null(ShownDialog())
            End Sub)
    End Sub
End Class
