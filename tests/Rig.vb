Imports System.IO
Imports GatewayDevice

''' <summary>
''' Starts a device stand-in on a line of its own, points COM1 at it, and runs the test on a UI
''' thread with frmModbusRtu shown as main shows it (its Load connects).
''' </summary>
Friend Module Rig
    Public Const SN As String = "GW202612001"

    Public Sub WithDevice(ByVal body As Action(Of Ui, Device), Optional ByVal configure As Action(Of Device) = Nothing)
        Using device As New Device()
            If configure IsNot Nothing Then configure(device)
            Dim link As String = Path.Combine(Path.GetTempPath(), "ethercan-" & Guid.NewGuid().ToString("N"))
            device.Start(link)
            Environment.SetEnvironmentVariable("COM1", link)
            Gloable.gComNum = 1
            Ui.Run(Sub(ui) body(ui, device))
        End Using
    End Sub

    Public Sub WithForm(ByVal body As Action(Of Ui, frmModbusRtu, Device), Optional ByVal configure As Action(Of Device) = Nothing)
        WithDevice(Sub(ui, device)
                       Dim form As New frmModbusRtu()
                       form.Show()
                       body(ui, form, device)
                   End Sub, configure)
    End Sub

    ''' <summary>A file in the temp folder holding the given text or bytes.</summary>
    Public Function TempFile(ByVal extension As String, Optional ByVal text As String = Nothing, Optional ByVal bytes As Byte() = Nothing) As String
        Dim name As String = Path.Combine(Path.GetTempPath(), "ethercan-" & Guid.NewGuid().ToString("N") & extension)
        If text IsNot Nothing Then File.WriteAllText(name, text)
        If bytes IsNot Nothing Then File.WriteAllBytes(name, bytes)
        Return name
    End Function
End Module

Friend Module FormHelpers
    ''' <summary>Answers the connect dialog with OK, as a user reconnecting does.</summary>
    Public Sub AcceptDialog(ByVal f As Form)
        Dim dialog As dlgConnect = TryCast(f, dlgConnect)
        If dialog IsNot Nothing Then dialog.OK_Button.PerformClick()
    End Sub

    ''' <summary>A row's cells joined by commas.</summary>
    Public Function Row(ByVal item As ListViewItem) As String
        Return String.Join(",", item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
    End Function

    Public Function Rows(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem).Select(AddressOf Row).ToArray()
    End Function

    Public Sub SelectNode(ByVal form As frmModbusRtu, ByVal text As String)
        form.TreeViewDevices.SelectedNode = form.TreeViewDevices.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = text)
    End Sub

    Public Sub SelectOnly(ByVal list As ListView, ByVal index As Integer)
        list.SelectedItems.Clear()
        list.Items(index).Selected = True
    End Sub
End Module
