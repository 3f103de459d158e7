''' <summary>
''' The graph window that the menu button opens. When it loads it hooks the sheet watcher to Excel
''' and opens the graph dialog; when it closes the menu may open it again.
''' </summary>
Public Class Form4
    Private applicationObject As Object

    ''' <summary>
    ''' sender is the Excel application that the sheet watcher is hooked to.
    ''' </summary>
    Public Sub SendAppObj(ByVal sender As Object)
        applicationObject = sender
    End Sub

    Private Sub Form4_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Setup_App_XEvent(applicationObject)
        UseFormBegin()
    End Sub

    Private Sub Form4_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Set_MuxF(4, False)
    End Sub
End Class
