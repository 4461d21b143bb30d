''' <summary>
''' Host window shown, hidden from the taskbar, just before the closing message of DoQuit and
''' DoUrgentQuit.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Size = New System.Drawing.Size(1, 1)
        Opacity = 0
    End Sub
End Class
