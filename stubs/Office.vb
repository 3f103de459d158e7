' Part of the stand-in for Microsoft Excel: its command bars (Microsoft.Office.Core), which are not
' to be had here. Only what the add-in calls, enough for its menu button to be added, clicked and
' removed.

Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoTriState
        msoFalse = 0
    End Enum

    Public Enum MsoScaleFrom
        msoScaleFromTopLeft = 0
    End Enum

    Public Class CommandBars
        Friend ReadOnly Bars As New List(Of CommandBar)

        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                Return Bars.Find(Function(b) b.Name = CStr(Index))
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public Name As String
        Public ReadOnly Controls As New CommandBarControls
    End Class

    ''' <summary>The controls of a bar or menu, in order; Index is 1-based.</summary>
    Public Class CommandBarControls
        Implements IEnumerable
        Friend ReadOnly List As New List(Of CommandBarControl)

        ''' <summary>Finds a control by its caption, or by its 1-based place.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                If TypeOf Index Is String Then
                    Dim found = List.Find(Function(c) c.Caption = CStr(Index))
                    If found Is Nothing Then Throw New ArgumentException("no control " & CStr(Index))
                    Return found
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Puts a new button before the control at Before, or at the end.</summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Before As Object = Nothing) As CommandBarControl
            Dim button As New CommandBarButton With {.Owner = Me}
            If Before Is Nothing Then
                List.Add(button)
            Else
                List.Insert(CInt(Before) - 1, button)
            End If
            Return button
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class CommandBarControl
        Friend Owner As CommandBarControls
        Public Caption As String
        Public Tag As String
        Public OnAction As String
        Public Visible As Boolean = True

        Public ReadOnly Property Index As Integer
            Get
                Return Owner.List.IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>Takes the control out of its menu.</summary>
        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Controls As New CommandBarControls
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Picture As stdole.IPictureDisp
        Public Mask As stdole.IPictureDisp

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>Raises Click as a user's click on the button does.</summary>
        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub
    End Class

End Namespace
