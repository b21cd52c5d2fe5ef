''' <summary>J1 and J2: Gloable.main, the connect dialog and the form it runs.</summary>
Public Class StartTests

    ''' <summary>Runs main, answering the dialog with the given choice; returns the forms it ran.</summary>
    Private Shared Function RunMain(ByVal ui As Ui, ByVal type As Integer, Optional ByVal ok As Boolean = True) As List(Of Form)
        Dim opened As New List(Of Form)
        ui.Answer = Sub(f)
                        Dim dialog As dlgConnect = TryCast(f, dlgConnect)
                        If dialog Is Nothing Then
                            ' frmModbusRtu is closed once its Load has connected and filled the tree.
                            Dim rtu As frmModbusRtu = TryCast(f, frmModbusRtu)
                            If rtu IsNot Nothing AndAlso rtu.TreeViewDevices.Nodes.Count = 0 Then Return
                            opened.Add(f)
                            f.Close()
                        ElseIf ok Then
                            dialog.cmbDeviceType.SelectedIndex = type
                            dialog.cmbCom.SelectedIndex = 0
                            dialog.OK_Button.PerformClick()
                        Else
                            dialog.Cancel_Button.PerformClick()
                        End If
                    End Sub
        Gloable.gDeviceType = Nothing
        Gloable.main()
        Return opened
    End Function

    <Fact>
    Public Sub J1_ChosenTypeRunsItsFormOnThePortChosen()
        WithDevice(Sub(ui, device)
                       Dim opened As List(Of Form) = RunMain(ui, 1)
                       Dim form As frmModbusRtu = Assert.IsType(Of frmModbusRtu)(Assert.Single(opened))
                       Assert.Equal(1, Gloable.gComNum)
                       Assert.Equal(SN, form.TreeViewDevices.Nodes(0).Text)
                   End Sub)
    End Sub

    <Fact>
    Public Sub J1_CancelOrNoTypeRunsNoForm()
        Ui.Run(Sub(ui)
                   Assert.Empty(RunMain(ui, 0, ok:=False))
                   Assert.Empty(RunMain(ui, -1))
                   Assert.Equal({"Please select device!"}, ui.Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub J2_OtherTypesOpenTheirWindows()
        Ui.Run(Sub(ui)
                   Assert.IsType(Of frmModbus)(Assert.Single(RunMain(ui, 0)))
                   Assert.IsType(Of FrmCANet)(Assert.Single(RunMain(ui, 2)))
               End Sub)
    End Sub
End Class
