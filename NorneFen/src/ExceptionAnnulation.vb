''' <summary>
''' Error of an undo: its message is shown in a message box when ShowInMsgBox, on the status bar
''' otherwise.
''' </summary>
Public Class ExceptionAnnulation
    Inherits Exception

    Public ReadOnly ShowInMsgBox As Boolean

    Public Sub New(ByVal pMessage As String, ByVal pShowInMsgBox As Boolean)
        MyBase.New(pMessage)
        ShowInMsgBox = pShowInMsgBox
    End Sub
End Class
