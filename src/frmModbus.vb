''' <summary>
''' The window for a "Modbus/Tcp-Can" device. Gloable.main only creates and runs it.
''' </summary>
Public Class frmModbus
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "Modbus/Tcp-Can"
    End Sub

End Class
