Imports System.IO
Imports System.Text

''' <summary>J3 to J12: connect, and the Modbus panel against the device stand-in.</summary>
Public Class ModbusPanelTests

    Private Shared ReadOnly Red As Drawing.Color = Drawing.Color.Red

    <Fact>
    Public Sub J3_ConnectPicksTheFaceByModeAndVersion()
        ' Mode is left at 2, and the device echoes it when asked with a 0x10 frame whose sixth
        ' byte is 0x14. That gives the configuration face: one root named by the serial number
        ' with three setting nodes, and the Modbus panel shown.
        WithForm(Sub(ui, form, device)
                     Dim root As TreeNode = Assert.Single(form.TreeViewDevices.Nodes.Cast(Of TreeNode))
                     Assert.Equal(SN, root.Text)
                     Assert.Equal({"Communication Setting", "Recieve CAN", "Transmit CAN"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                     Assert.True(form.PanelModbus.Visible)
                     Assert.True(form.btnUpLoad.Enabled)
                 End Sub)
        ' Mode 1 gives the app-update face instead: the app download button is enabled and the
        ' Modbus panel stays hidden.
        WithForm(Sub(ui, form, device)
                     Assert.True(form.btnDownApp.Enabled)
                     Assert.False(form.PanelModbus.Visible)
                 End Sub, Sub(d) d.Mode = 1)
    End Sub

    <Fact>
    Public Sub J3_NoAnswerClosesThePortAndAMissingPortIsReported()
        ' While the device is muted, the connect attempt gets no answer, so the form shows its one
        ' connect-failure message.
        WithForm(Sub(ui, form, device)
                     Assert.Equal({"连接设备失败"}, ui.Messages)
                     ' The port was closed: connecting again opens it without a complaint.
                     device.Mute = False
                     ui.Answer = AddressOf AcceptDialog
                     form.btnConnect.PerformClick()
                     Assert.Equal({"连接设备失败"}, ui.Messages)
                     Assert.Equal(SN, form.TreeViewDevices.Nodes(0).Text)
                 End Sub, Sub(d) d.Mute = True)
        ' Pointing COM1 at a path that does not exist makes the port's Open throw when the form
        ' first shows. The form reports the open failure and builds no tree.
        Environment.SetEnvironmentVariable("COM1", Path.Combine(Path.GetTempPath(), "ethercan-no-such-port"))
        Ui.Run(Sub(ui)
                   Dim form As New frmModbusRtu()
                   form.Show()
                   Assert.Contains("打开 COM1口失败", ui.Messages)
                   Assert.Equal(0, form.TreeViewDevices.Nodes.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub J4_ReconnectOverTheOpenPortShowsTheSerialNumberOnce()
        ' Connecting again while the port is still open makes Rs232.Open throw, which the form
        ' reports as an open failure. The tree still holds a single root with its three children,
        ' so the serial number is not added twice.
        WithForm(Sub(ui, form, device)
                     ui.Answer = AddressOf AcceptDialog
                     form.btnConnect.PerformClick()
                     Assert.Equal({"打开 COM1口失败"}, ui.Messages)
                     Dim root As TreeNode = Assert.Single(form.TreeViewDevices.Nodes.Cast(Of TreeNode))
                     Assert.Equal(SN, root.Text)
                     Assert.Equal(3, root.Nodes.Count)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J5_TreeNodeShowsItsListAndEditor()
        ' Each of the three nodes is selected in turn. Only that node's list and editor panel may
        ' be visible, and the other four controls must be hidden.
        WithForm(Sub(ui, form, device)
                     Dim views As New Dictionary(Of String, Control()) From {
                         {"Communication Setting", {form.ListViewComm, form.panelComm}},
                         {"Recieve CAN", {form.ListViewRec, form.panelRec}},
                         {"Transmit CAN", {form.ListViewSend, form.panelSend}}}
                     For Each node As String In views.Keys
                         SelectNode(form, node)
                         For Each pair In views
                             For Each c As Control In pair.Value
                                 Assert.Equal(pair.Key = node, c.Visible)
                             Next
                         Next
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub J6_UploadFillsTheThreeLists()
        WithForm(Sub(ui, form, device)
                     form.btnUpLoad.PerformClick()
                     Assert.Equal({"UpLoad Data Success!"}, ui.Messages)
                     ' The device's default settings map as follows: field 5 gives Node ID 1,
                     ' field 3 gives baud index 7, format bits 0x03 give N, 8 and 1, and field 6
                     ' gives CAN baud 3.
                     Assert.Equal({"Node ID,1", "RS233/485 Baud,7", "Parity,N", "ByteSize,8", "StopBits,1", "CAN Baudrate,3"}, Rows(form.ListViewComm))
                     ' Receive rows hold a 4-byte little-endian id, so 81 01 00 00 shows as
                     ' 00000181; the address byte 0x10 shows as 10.
                     Assert.Equal({"1,00000181,0,0,10,2", "2,00000182,0,0,20,4"}, Rows(form.ListViewRec))
                     ' The transmit address byte 0x30 shows as 130. The timer bytes E8 03 are read
                     ' little-endian as 0x3E8 = 1000.
                     Assert.Equal({"1,00000201,0,0,130,8,0,1000"}, Rows(form.ListViewSend))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J7_SettingsRowsEditThroughComboOrTextBox()
        WithForm(Sub(ui, form, device)
                     form.btnUpLoad.PerformClick()
                     SelectNode(form, "Communication Setting")
                     SelectOnly(form.ListViewComm, 1)
                     Assert.True(form.cmbComm.Visible)
                     Assert.False(form.txtComEdit.Visible)
                     Assert.Equal("9600", form.cmbComm.Text)
                     ' Picking a combo entry writes its index, not its text, into the row and
                     ' marks the row red as edited.
                     form.cmbComm.SelectedIndex = 2
                     Assert.Equal("RS233/485 Baud,2", Row(form.ListViewComm.Items(1)))
                     Assert.Equal(Red, form.ListViewComm.Items(1).BackColor)
                     SelectOnly(form.ListViewComm, 0)
                     Assert.True(form.txtComEdit.Visible)
                     Assert.False(form.cmbComm.Visible)
                     Assert.Equal("1", form.txtComEdit.Text)
                     ' The Node ID row has not been edited yet, so it is not red. It turns red
                     ' only once the text box changes it.
                     Assert.NotEqual(Red, form.ListViewComm.Items(0).BackColor)
                     form.txtComEdit.Text = "9"
                     Assert.Equal("Node ID,9", Row(form.ListViewComm.Items(0)))
                     Assert.Equal(Red, form.ListViewComm.Items(0).BackColor)
                 End Sub)
        ' A baud index past the combo's list is shown as 0, which the combo can select.
        WithForm(Sub(ui, form, device)
                     form.btnUpLoad.PerformClick()
                     SelectNode(form, "Communication Setting")
                     SelectOnly(form.ListViewComm, 1)
                     Assert.Equal("0", form.cmbComm.Text)
                 End Sub, Sub(d) d.Settings(3) = 14)
    End Sub

    <Fact>
    Public Sub J8_ReceiveRowsAreAddedEditedAndDeleted()
        WithForm(Sub(ui, form, device)
                     SelectNode(form, "Recieve CAN")
                     ' Button1 adds a receive row numbered one past the last, with every field at
                     ' 0.
                     form.Button1.PerformClick()
                     form.Button1.PerformClick()
                     Assert.Equal({"1,0,0,0,0,0", "2,0,0,0,0,0"}, Rows(form.ListViewRec))
                     SelectOnly(form.ListViewRec, 1)
                     form.txtRecID.Text = "181"
                     form.cmbRecFormat.SelectedIndex = 1
                     form.cmbRecType.SelectedIndex = 1
                     form.txtRecAddr.Text = "1F"
                     form.txtRecLen.Text = "4"
                     ' Editing the selected row changes only that row and turns it red; the
                     ' untouched first row stays uncoloured.
                     Assert.Equal({"1,0,0,0,0,0", "2,181,1,1,1F,4"}, Rows(form.ListViewRec))
                     Assert.Equal(Red, form.ListViewRec.Items(1).BackColor)
                     Assert.NotEqual(Red, form.ListViewRec.Items(0).BackColor)
                     SelectOnly(form.ListViewRec, 0)
                     form.btnRecDelete.PerformClick()
                     Assert.Equal({"2,181,1,1,1F,4"}, Rows(form.ListViewRec))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J9_TransmitRowsAreAddedEditedAndDeleted()
        WithForm(Sub(ui, form, device)
                     SelectNode(form, "Transmit CAN")
                     form.btnSendAdd.PerformClick()
                     form.btnSendAdd.PerformClick()
                     ' New transmit rows start with address 100, which is the stored address byte
                     ' 0 as J10 reads it, and with timer 0.
                     Assert.Equal({"1,0,0,0,100,0,0,0", "2,0,0,0,100,0,0,0"}, Rows(form.ListViewSend))
                     SelectOnly(form.ListViewSend, 0)
                     form.txtSendID.Text = "1ABCDEF"
                     form.cmbSendFormat.SelectedIndex = 1
                     form.cmbSendType.SelectedIndex = 1
                     form.txtSendAddr.Text = "1A3"
                     form.txtSendLen.Text = "8"
                     form.cmbSendTrace.SelectedIndex = 1
                     form.txtSendTimer.Text = "500"
                     Assert.Equal({"1,1ABCDEF,1,1,1A3,8,1,500", "2,0,0,0,100,0,0,0"}, Rows(form.ListViewSend))
                     Assert.Equal(Red, form.ListViewSend.Items(0).BackColor)
                     SelectOnly(form.ListViewSend, 1)
                     form.btnSendDelete.PerformClick()
                     Assert.Equal({"1,1ABCDEF,1,1,1A3,8,1,500"}, Rows(form.ListViewSend))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J10_DownloadLeavesTheDeviceHoldingTheEdits()
        WithForm(Sub(ui, form, device)
                     form.btnUpLoad.PerformClick()
                     form.ListViewComm.Items(0).SubItems(1).Text = "9"
                     form.ListViewComm.Items(2).SubItems(1).Text = "E"
                     form.ListViewRec.Items(0).SubItems(1).Text = "281"
                     form.ListViewSend.Items(0).SubItems(4).Text = "140"
                     form.btnDownLoad.PerformClick()
                     Assert.Equal({"UpLoad Data Success!", "Download data Success!"}, ui.Messages)
                     ' Node ID 9 reaches field 5. Parity E turns format 0x03 into 0x1B, while baud
                     ' and CAN baud stay at 7 and 3.
                     Assert.Equal(New UInteger() {7, &H1B, 9, 3}, {device.Settings(3), device.Settings(4), device.Settings(5), device.Settings(6)})
                     ' The id edited to 281 is sent as little-endian 81 02. The second row is sent
                     ' back unchanged.
                     Assert.Equal({New Byte() {&H81, 2, 0, 0, 0, 0, &H10, 2}, New Byte() {&H82, 1, 0, 0, 0, 0, &H20, 4}}, device.ReceiveRows)
                     ' The edited address 140 arrives as byte 0x40, so the list shows the stored
                     ' address plus 0x100.
                     Assert.Equal({New Byte() {1, 2, 0, 0, 0, 0, &H40, 8, 0, &HE8, 3}}, device.TransmitRows)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J10_TransmitRowThatDoesNotParseStopsTheDownload()
        WithForm(Sub(ui, form, device)
                     SelectNode(form, "Transmit CAN")
                     form.btnSendAdd.PerformClick()
                     ' Address 50 lies below the 100 that stands for byte 0. The form refuses the
                     ' row with two messages, and the device keeps its single row at 0x30, so
                     ' nothing from the transmit table was sent.
                     form.ListViewSend.Items(0).SubItems(4).Text = "50"
                     form.btnDownLoad.PerformClick()
                     Assert.Equal({"读取数据错误Send!", "Download Data Fault..3"}, ui.Messages)
                     Assert.Single(device.TransmitRows)
                     Assert.Equal(CByte(&H30), device.TransmitRows(0)(6))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J11_SaveAsWritesTheThreeSectionsInGB2312()
        WithForm(Sub(ui, form, device)
                     form.btnUpLoad.PerformClick()
                     ' The id text is written to the file as it stands, without being parsed,
                     ' which is why a non-hex character ends up in the receive section.
                     form.ListViewRec.Items(0).SubItems(1).Text = "读"
                     Dim file As String = TempFile(".cfg")
                     ui.Files.Enqueue(file)
                     form.btnSaveAs.PerformClick()
                     Assert.Equal("Save As Success!", ui.Messages.Last())
                     ' The row numbers are left out, entries are keyed from 0 after a NUM count,
                     ' and the section name is spelled as the form writes it. The final empty
                     ' string yields a trailing CRLF.
                     Assert.Equal(String.Join(vbCrLf, "[Setting]", "Node ID=1", "RS233/485 Baud=7", "Parity=N", "ByteSize=8", "StopBits=1", "CAN Baudrate=3",
                                              "[Receive CAN]", "NUM=2", "0=读,0,0,10,2", "1=00000182,0,0,20,4",
                                              "[Trasmit CAN]", "NUM=1", "0=00000201,0,0,130,8,0,1000", ""),
                                  IO.File.ReadAllText(file, Encoding.GetEncoding("gb2312")))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J12_OpenBringsBackWhatSaveAsWrote()
        WithForm(Sub(ui, form, device)
                     form.btnUpLoad.PerformClick()
                     Dim lists As ListView() = {form.ListViewComm, form.ListViewRec, form.ListViewSend}
                     Dim before As String()() = lists.Select(AddressOf Rows).ToArray()
                     Dim file As String = TempFile(".cfg")
                     ui.Files.Enqueue(file)
                     form.btnSaveAs.PerformClick()
                     ' Clearing the lists and the tree first means any rows and nodes seen after
                     ' Open can only have come from the file.
                     form.ListViewRec.Items.Clear()
                     form.ListViewSend.Items.Clear()
                     form.TreeViewDevices.Nodes.Clear()
                     ui.Files.Enqueue(file)
                     form.btnOpen.PerformClick()
                     ' The lists must match their state after the upload, and Open must rebuild
                     ' one root with the three setting nodes.
                     Assert.Equal(before, lists.Select(AddressOf Rows).ToArray())
                     Assert.Equal(3, Assert.Single(form.TreeViewDevices.Nodes.Cast(Of TreeNode)).Nodes.Count)
                 End Sub)
    End Sub
End Class
