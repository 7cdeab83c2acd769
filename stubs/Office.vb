' Stand-in for Office's command bars, which only Excel hosts and which can't run here: the members
' RegCell calls, holding the menu that the Excel stand-in's window shows.
Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Class CommandBarControl
        Public Caption As String
        Public Visible As Boolean
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits List(Of CommandBarControl)

        ''' <summary>
        ''' Id, Before and Temporary are ignored and each control is appended at the end, unlike
        ''' Office, where Before sets the position of the new control.
        ''' </summary>
        Public Overloads Function Add(ByVal Type As MsoControlType, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim vControl As CommandBarControl = New CommandBarButton
            If Type = MsoControlType.msoControlPopup Then vControl = New CommandBarPopup
            Add(vControl)
            Return vControl
        End Function
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Public Controls As New CommandBarControls
    End Class

    Public Class CommandBar
        Public Controls As New CommandBarControls
    End Class

End Namespace
