''' <summary>
''' The window for a "CANet" device. Gloable.main only creates and runs it.
''' </summary>
Public Class FrmCANet
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "CANet"
    End Sub

End Class
