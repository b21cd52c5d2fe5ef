Public Class dlgConnect

    ''' <summary>The address typed in the IP box, taken when OK is pressed.</summary>
    Public ipAddress As String = ""

    Private Sub dlgConnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Entry i names port i + 1, as main reads it.
        If cmbCom.Items.Count = 0 Then
            For i As Integer = 1 To 16
                cmbCom.Items.Add("COM" & i)
            Next
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ipAddress = txtIP.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
