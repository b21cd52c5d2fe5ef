' Connects to a device over a serial port, asks its mode and version with 13-byte frames, and then
' shows either the older settings panel or a Modbus panel with a device tree. Uploading requests
' three configuration groups with "CONFIG_GET" frames, and doWithUpload parses each reply in
' readBuffer into the communication, receive or transmit list view. GetMapValue2 and
' MapValueToStr2 convert transmit records between text lines and an 11-byte-per-record buffer
' layout. Selecting a list row copies it into edit controls, and edits write back into the row,
' tinting it when the text changed. The wait loops depend on inBuf, inBufIndex, RecOK and
' readBuffer changing during Application.DoEvents or doRead.
Option Strict Off
Option Explicit On
Imports System
Imports System.Timers
Imports System.Threading


Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Packs up to 32 text lines of seven comma-separated fields into mBuf from start. The first
    ''' byte is the line count, followed by 11 bytes per line: a 4-byte hex ID low byte first, two
    ''' decimal bytes, the address low byte, two decimal bytes and a 16-bit decimal value low byte
    ''' first. Returns the bytes written, 1 + 11 per line, so one line gives 12. Too many lines, a
    ''' short line, a wrong field count or any exception returns 0, and bytes already written are
    ''' left in mBuf.
    ''' </summary>
    Public Function GetMapValue2(ByVal strTemp As String, ByRef mBuf As Byte(), Optional ByVal start As Short = 0) As Object
        Dim icnt As Integer
        Dim i As Integer = start
        ' Line breaks at the end are dropped, so a trailing line feed leaves no empty line.
        Dim secLine As String() = strTemp.TrimEnd(ControlChars.Cr, ControlChars.Lf).Split(ControlChars.Lf)
        Dim mLen As Integer = secLine.Length
        Dim sstr As String()
        ' More than 32 lines is rejected before anything is written to mBuf.
        If secLine.Length > 32 Then
            Return 0
        End If
        ' The count byte sits at start; the records begin at start + 1, once i is advanced below.
        mBuf(i) = secLine.Length
        Try
            ' Removes a trailing CR from each line, because splitting on LF alone leaves the CR of
            ' CRLF text attached.
            For icnt = 0 To secLine.Length - 1
                ' An empty line between records throws on this Substring, and the Catch turns the
                ' whole call into 0.
                If secLine(icnt).Substring(secLine(icnt).Length - 1) = vbCr Then
                    secLine(icnt) = secLine(icnt).Substring(0, secLine(icnt).Length - 1)
                End If
            Next
            i += 1
            For icnt = 0 To mLen - 1
                ' A line of 10 characters or fewer cannot hold seven fields, so the call returns
                ' 0.
                If secLine(icnt).Length > 10 Then
                    sstr = secLine(icnt).Split(","c)
                    If sstr.Length = 7 Then
                        Dim srcport As UInteger
                        ' The ID is parsed as hex and split into four bytes, lowest first, e.g.
                        ' "1A2B" is 0x1A2B, stored as 2B, 1A, 00, 00.
                        srcport = Convert.ToUInt32(sstr(0), 16)
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = srcport \ &H100
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = srcport \ &H100
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = srcport \ &H100
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        ' Val reads decimal text, and Mod &H100 keeps only the low byte, e.g. 300
                        ' is stored as 44. A negative value cannot convert to UInteger, and the
                        ' Catch returns 0.
                        srcport = Val(sstr(1))
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = Val(sstr(2))
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        ' The text form of this field is "1" followed by two hex digits, as
                        ' MapValueToSend and MapValueToStr2 write it. Only the low byte is
                        ' stored, e.g. "1A3" is 0x1A3, minus 256 is 0xA3.
                        srcport = Convert.ToUInt16(sstr(3), 16)
                        srcport -= 256
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = Val(sstr(4))
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = Val(sstr(5))
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        ' The last field is stored as two bytes, low byte first, e.g. 1000 becomes
                        ' E8, 03. Bits above 16 are dropped.
                        srcport = Val(sstr(6))
                        mBuf(i) = srcport Mod &H100
                        i += 1
                        srcport = srcport \ &H100
                        mBuf(i) = srcport Mod &H100
                        i += 1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Next
        Catch ex As Exception
            Return 0
        End Try
        ' The count includes the leading count byte, so it matches the span written from start.
        Return i - start
    End Function

    ''' <summary>
    ''' Turns mLen 11-byte records at start back into the text GetMapValue2 reads, one record per
    ''' line, joined by CRLF with no break after the last. Here start points at the first record,
    ''' not at the count byte.
    ''' </summary>
    Public Function MapValueToStr2(ByVal mLen As Integer, ByVal rbuf As Byte(), ByVal start As Short) As String
        Dim strTemp As String = ""
        Dim icnt As Integer = start
        Dim strTmp As String = ""
        Dim i As Integer
        For i = 0 To mLen - 1
            ' Of the top three ID bytes, the leading ones whose hex text is "00" are left out. The
            ' lowest byte is always printed.
            strTmp = myHex(rbuf(icnt + 3))
            If strTmp <> "00" Then
                strTemp &= strTmp
            End If
            strTmp = myHex(rbuf(icnt + 2))
            If strTmp <> "00" Or rbuf(icnt + 3) <> 0 Then
                strTemp &= strTmp
            End If
            strTmp = myHex(rbuf(icnt + 1))
            If strTmp <> "00" Or rbuf(icnt + 3) <> 0 Or rbuf(icnt + 2) <> 0 Then
                strTemp &= strTmp
            End If
            ' The lowest ID byte is always added, so ID bytes 2B, 1A, 00, 00 produce the hex text
            ' of 1A followed by that of 2B.
            strTemp &= myHex(rbuf(icnt)) & ","
            icnt += 4
            ' Str puts a leading space before a non-negative number. GetMapValue2 reads these
            ' fields with Val, which skips that space.
            strTemp &= Str(rbuf(icnt)) & ","
            icnt += 1
            strTemp &= Str(rbuf(icnt)) & ","
            icnt += 1
            ' The address in the "1" and two hex digits form that GetMapValue2 reads.
            strTemp &= "1" & myHex(rbuf(icnt)) & ","
            icnt += 1
            strTemp &= Str(rbuf(icnt)) & ","
            icnt += 1
            strTemp &= Str(rbuf(icnt)) & ","
            icnt += 1
            ' The 16-bit value is read low byte first, matching the way GetMapValue2 writes it, so
            ' E8, 03 gives 1000.
            strTemp &= Str(rbuf(icnt + 1) * 256 + rbuf(icnt))
            If i < mLen - 1 Then
                strTemp &= vbCrLf
            End If
            ' Skips the two value bytes, so each record uses 11 bytes in all.
            icnt += 2
        Next
        Return strTemp
    End Function
    ''' <summary>
    ''' Rebuilds the six communication rows, each keyed by its own label and given a blank value
    ''' column. doWithUpload writes to these rows by index 0 to 5, so this order decides where each
    ''' field lands.
    ''' </summary>
    Public Sub newListViewComm()
        ListViewComm.Items.Clear()
        ListViewComm.Items.Add("Node ID", "Node ID", 0)
        ListViewComm.Items.Item("Node ID").SubItems.Add(" ")
        ListViewComm.Items.Add("RS233/485 Baud", "RS233/485 Baud", 0)
        ListViewComm.Items.Item("RS233/485 Baud").SubItems.Add(" ")
        ListViewComm.Items.Add("Parity", "Parity", 0)
        ListViewComm.Items.Item("Parity").SubItems.Add(" ")
        ListViewComm.Items.Add("ByteSize", "ByteSize", 0)
        ListViewComm.Items.Item("ByteSize").SubItems.Add(" ")
        ListViewComm.Items.Add("StopBits", "StopBits", 0)
        ListViewComm.Items.Item("StopBits").SubItems.Add(" ")
        ListViewComm.Items.Add("CAN Baudrate", "CAN Baudrate", 0)
        ListViewComm.Items.Item("CAN Baudrate").SubItems.Add(" ")
    End Sub


    ''' <summary>
    ''' Sends a 13-byte query with 16 in byte 0, 8 in byte 3 and 20 in byte 5. It waits for a reply
    ''' of at least 13 bytes that has 16 and 20 in the same positions, and returns that reply's byte
    ''' 6 as the mode. Returns 0 if no matching reply arrives.
    ''' </summary>
    Public Function getMode() As Short
        Dim tempData(12) As Byte
        Dim num As Integer
        tempData(0) = 16
        tempData(1) = 0
        tempData(2) = 0
        tempData(3) = 8
        tempData(4) = 0
        tempData(5) = 20
        tempData(6) = 0
        tempData(7) = 0
        tempData(8) = 0
        tempData(9) = 0
        tempData(10) = 0
        tempData(11) = 0
        tempData(12) = 0
        ' inBufIndex is reset before the write, so a reply left from an earlier exchange cannot
        ' satisfy the check below.
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(tempData)
        RecWaitTimer = 0
        ' Each pass sleeps about 1 ms and runs DoEvents so the receive side can fill inBuf. The
        ' wait ends after 500 passes, or after READ_BUFFER_SIZE passes if that is smaller.
        For num = 1 To READ_BUFFER_SIZE
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                Exit For
            End If
            If (inBufIndex >= 13 AndAlso (inBuf(0) = 16 And inBuf(5) = 20)) Then
                Return inBuf(6)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Same exchange as getMode, but with command byte 21. Byte 6 of the matching reply is returned
    ''' as the version, and 0 is returned on timeout.
    ''' </summary>
    Public Function getVer() As Short
        Dim tempData(12) As Byte
        Dim num As Integer
        tempData(0) = 16
        tempData(1) = 0
        tempData(2) = 0
        tempData(3) = 8
        tempData(4) = 0
        tempData(5) = 21
        tempData(6) = 0
        tempData(7) = 0
        tempData(8) = 0
        tempData(9) = 0
        tempData(10) = 0
        tempData(11) = 0
        tempData(12) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(tempData)
        RecWaitTimer = 0
        For num = 1 To READ_BUFFER_SIZE
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                Exit For
            End If
            If (inBufIndex >= 13 AndAlso (inBuf(0) = 16 And inBuf(5) = 21)) Then
                Return inBuf(6)
            End If
        Next
        Return 0
    End Function
    
    ''' <summary>
    ''' After Connect succeeds, mode 1 shows the first panel and enables app download. Mode 2 with
    ''' version 1 takes the older ReadOldVer and ReadCFG path. Mode 2 with version 2 shows the
    ''' Modbus panel and builds the device tree. Any other mode or version leaves the UI as it was,
    ''' and isConnect is set True only on the version 2 path.
    ''' </summary>
    Public Sub ConnectDevice(ByVal mComNum As Integer)
        Dim bMode, bVer As Byte
        If Connect(mComNum) Then
            '--------------------------------------------------get device version and mode
            bMode = getMode()
            If bMode = 1 Then
                PanelFirst.Visible = True
                btnDownApp.Enabled = True
            End If

            If bMode = 2 Then
                bVer = getVer()
                If bVer = 1 Then
                    ' If ReadOldVer fails, no controls are enabled. If ReadCFG fails afterwards,
                    ' the controls stay enabled and no message is shown.
                    If ReadOldVer() = True Then
                        PanelCMB232.Visible = True
                        TabControl1.Enabled = True
                        btnDefault.Enabled = True
                        btnRead.Enabled = True
                        btnWrite.Enabled = True
                        btnConnect.Text = "断开连接"
                        If ReadCFG() = True Then
                            MsgBox("读取参数成功！")
                        End If
                    Else
                        MsgBox("读取参数失败！")
                    End If
                ElseIf bVer = 2 Then
                    PanelModbus.Visible = True
                    btnUpLoad.Enabled = True
                    btnDownLoad.Enabled = True
                    btnOpen.Enabled = True
                    btnSaveAs.Enabled = True
                    PanelFirst.Visible = False
                    PanelModbus.Dock = DockStyle.Fill
                    isConnect = True
                    ' btnConnect_Click clears the tree first, so key "1" is unique when it is
                    ' looked up on the next line.
                    TreeViewDevices.Nodes.Add("1", mdeviceSn, 1, 1)
                    ' These child texts must match the Case strings in TreeViewDevices_AfterSelect
                    ' character for character, including the spelling "Recieve CAN".
                    TreeViewDevices.Nodes.Item("1").Nodes.Add("Communication Setting")
                    TreeViewDevices.Nodes.Item("1").Nodes.Add("Recieve CAN")
                    TreeViewDevices.Nodes.Item("1").Nodes.Add("Transmit CAN")
                    TreeViewDevices.Nodes.Item("1").ExpandAll()
                    labItems.Text = "DeviceSN:" & mdeviceSn
                End If
            End If
        Else
            isConnect = False
        End If
    End Sub

    ''' <summary>
    ''' Clears the tree and resets the dialog's device type to its first entry. ConnectDevice is
    ''' called with gComNum only when the dialog returns OK.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        TreeViewDevices.Nodes.Clear()
        My.Forms.dlgConnect.cmbDeviceType.SelectedIndex = 0
        If My.Forms.dlgConnect.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ConnectDevice(gComNum)
        End If

    End Sub

    Private Sub TimerState_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerState.Tick

    End Sub

    ''' <summary>
    ''' Shows the list view and panel that belong to the chosen child node and hides the other two.
    ''' Selecting the device node itself matches no case, so only labItems changes.
    ''' </summary>
    Private Sub TreeViewDevices_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewDevices.AfterSelect

        labItems.Text = e.Node.Text
        Select Case e.Node.Text
            Case "Communication Setting"
                ListViewComm.Visible = True
                ListViewComm.Dock = DockStyle.Fill
                ListViewRec.Visible = False
                ListViewSend.Visible = False
                panelComm.Visible = True
                panelRec.Visible = False
                panelSend.Visible = False
                panelComm.Dock = DockStyle.Fill
            Case "Recieve CAN"
                ListViewComm.Visible = False
                ListViewRec.Visible = True
                ListViewSend.Visible = False
                ListViewRec.Dock = DockStyle.Fill
                panelComm.Visible = False
                panelRec.Visible = True
                panelSend.Visible = False
                panelRec.Dock = DockStyle.Fill
            Case "Transmit CAN"
                ListViewComm.Visible = False
                ListViewRec.Visible = False
                ListViewSend.Visible = True
                ListViewSend.Dock = DockStyle.Fill
                panelComm.Visible = False
                panelRec.Visible = False
                panelSend.Visible = True
                panelSend.Dock = DockStyle.Fill
        End Select

    End Sub

    Private Sub panelComm_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelComm.Paint

    End Sub

    ''' <summary>
    ''' Hides both editors first, then shows the baud combo for the baud row and the text box for
    ''' every other row. The caption is then picked from the label just set.
    ''' </summary>
    Private Sub ListViewComm_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewComm.SelectedIndexChanged

        Dim itemCol As ListView.SelectedListViewItemCollection = ListViewComm.SelectedItems
        Dim itemRow As ListViewItem
        txtComEdit.Visible = False
        cmbComm.Visible = False
        For Each itemRow In itemCol

            If itemRow.SubItems(0).Text = "RS233/485 Baud" Then
                labComName.Text = itemRow.SubItems(0).Text
                cmbComm.Visible = True
                cmbComm.Items.Clear()
                ' The combo index is the baud code, with "0" as a placeholder at index 0. The row
                ' stores that index, so "7" selects "9600". doWithUpload turns values above 11
                ' into 0, which keeps the stored code within these 12 entries.
                cmbComm.Items.Add("0")
                cmbComm.Items.Add("115200")   '1
                cmbComm.Items.Add("57600")
                cmbComm.Items.Add("56000")
                cmbComm.Items.Add("43000")
                cmbComm.Items.Add("38400")   '5
                cmbComm.Items.Add("19200")
                cmbComm.Items.Add("9600")
                cmbComm.Items.Add("4800")
                cmbComm.Items.Add("2400")
                cmbComm.Items.Add("1200")
                cmbComm.Items.Add("600")
                cmbComm.SelectedIndex = CInt(Val(itemRow.SubItems(1).Text))
            ElseIf itemRow.SubItems(0).Text = "CAN Baudrate" Then
                labComName.Text = itemRow.SubItems(0).Text
                txtComEdit.Visible = True
                txtComEdit.Text = itemRow.SubItems(1).Text
            Else
                labComName.Text = itemRow.SubItems(0).Text
                txtComEdit.Visible = True
                txtComEdit.Text = itemRow.SubItems(1).Text
            End If

            Select Case labComName.Text
                Case "Node ID"
                    labCaption.Text = "设置Modbus节点ID 0-255"
                Case "RS233/485 Baud"
                    labCaption.Text = "设置RS232/485波特率"
                Case "Parity"
                    labCaption.Text = "设置校验方式，默认值：N,N-无校验,A-奇校验,E-偶校验"
                Case "CAN Baudrate"
                    labCaption.Text = "设置Can波特率，1=1000K,2=500k,3=250k,4=200k,5=125k,6=100k," & _
                                      vbCrLf & "7=50k,8=10k,9=5k,其它自定义波特率输入自定义数据"
                Case "ByteSize"
                    labCaption.Text = "设置数据长度，默认：8"
                Case "StopBits"
                    labCaption.Text = "设置停止位数，默认：1"
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Sends a 13-byte "CONFIG_GET" request whose byte 12 is the group number com. It then polls
    ''' doRead about every 9 ms, with DoEvents, until RecOK turns True. It returns True after a
    ''' further 100 ms pause, or shows a message and returns False once 4 seconds have passed.
    ''' </summary>
    Public Function SendUploadComm(ByVal com As Byte) As Boolean
        Dim dataAll(100) As Byte
        Dim intervalTime As System.TimeSpan
        Dim lastTime As DateTime

        dataAll(0) = Asc("C")
        dataAll(1) = Asc("O")
        dataAll(2) = Asc("N")
        dataAll(3) = Asc("F")
        dataAll(4) = Asc("I")
        dataAll(5) = Asc("G")
        dataAll(6) = Asc("_")
        dataAll(7) = Asc("G")
        dataAll(8) = Asc("E")
        dataAll(9) = Asc("T")
        dataAll(10) = 0
        dataAll(11) = 0
        dataAll(12) = com
        ' Only the first 13 bytes of the 101-byte buffer are sent.
        Call SendData(dataAll, 0, 13)
        ' RecOK is cleared so that the loop below waits for a new reply to be flagged.
        RecOK = False
        lastTime = Now
        Do While True
            System.Threading.Thread.Sleep(9)
            Application.DoEvents()
            intervalTime = Now - lastTime
            doRead()
            If RecOK = True Then
                System.Threading.Thread.Sleep(100)
                Return True
            ElseIf intervalTime.TotalMilliseconds > 4000 Then
                MsgBox("Upload Device Param Fault!")
                Return False

            End If
        Loop

    End Function

    ''' <summary>
    ''' Requests groups 1, 2 and 3 in order, and parses each reply before sending the next request.
    ''' A failed request stops the chain, and groups already shown stay on screen.
    ''' </summary>
    Private Sub btnUpLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpLoad.Click
        If SendUploadComm(1) = True Then
            doWithUpload()
            If SendUploadComm(2) = True Then
                doWithUpload()
                If SendUploadComm(3) = True Then
                    doWithUpload()
                    MsgBox("UpLoad Data Success!")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the first 10 bytes of readBuffer spell CONFIG_ACK, and then dispatches on
    ''' byte 12, the group number. Group 1 fills the communication rows, while groups 2 and 3 take a
    ''' record count from byte 14 and records from byte 15.
    ''' </summary>
    Public Sub doWithUpload()
        Dim strFlag As String
        Dim i As Int16
        Dim begin, len As Integer
        Dim code, fieldId As Integer
        Dim tempValue As Long
        Dim tempValue1 As Long
        strFlag = ""
        For i = 0 To 9
            strFlag = strFlag & Chr(readBuffer(i))
        Next i
        begin = 0
        tempValue = 0
        If strFlag = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case 1
                    Call newListViewComm()
                    begin = 13
                    Do While True
                        ' begin is advanced before each read, so scanning starts at byte 14. Bytes
                        ' other than 5 are skipped one at a time. A field ID outside 3 to 6 is
                        ' skipped along with its 5, and scanning goes on.
                        begin += 1
                        code = readBuffer(begin)
                        If code = &H5 Then
                            begin += 1
                            fieldId = readBuffer(begin)
                            Select Case fieldId
                                Case &H3
                                    begin += 1
                                    tempValue = readBuffer((begin + 3))
                                    tempValue = ((tempValue * 256) + readBuffer((begin + 2)))
                                    tempValue = ((tempValue * 256) + readBuffer((begin + 1)))
                                    ' The four value bytes are combined low byte first, e.g. 80,
                                    ' 25, 00, 00 gives 0x2580, which is 9600.
                                    tempValue = ((tempValue * 256) + readBuffer(begin))
                                    begin += 3
                                    ' A baud index above 11, past the combo list, is shown as 0.
                                    ' For example, 7 is the "9600" entry in the combo list.
                                    If (tempValue > 11) Then
                                        tempValue = 0
                                    End If
                                    Me.ListViewComm.Items.Item(1).SubItems.Item(1).Text = tempValue.ToString
                                Case &H4
                                    begin += 1
                                    tempValue = readBuffer((begin + 3))
                                    tempValue = ((tempValue * 256) + readBuffer((begin + 2)))
                                    tempValue = ((tempValue * 256) + readBuffer((begin + 1)))
                                    tempValue = ((tempValue * 256) + readBuffer(begin))
                                    begin += 3
                                    ' Bit 3 turns parity on, and bit 4 then chooses E over A. For
                                    ' example, 0x18 shows "E", 0x08 shows "A" and 0x00 shows "N".
                                    ' Bit 2 chooses 2 stop bits, and ByteSize is always shown as
                                    ' 8.
                                    If ((tempValue And 8) = 8) Then
                                        If ((tempValue And &H10) = 16) Then
                                            Me.ListViewComm.Items.Item(2).SubItems.Item(1).Text = "E"
                                        Else
                                            Me.ListViewComm.Items.Item(2).SubItems.Item(1).Text = "A"
                                        End If
                                    Else
                                        Me.ListViewComm.Items.Item(2).SubItems.Item(1).Text = "N"
                                    End If
                                    If ((tempValue And 4) = 4) Then
                                        Me.ListViewComm.Items.Item(4).SubItems.Item(1).Text = "2"
                                    Else
                                        Me.ListViewComm.Items.Item(4).SubItems.Item(1).Text = "1"
                                    End If
                                    Me.ListViewComm.Items.Item(3).SubItems.Item(1).Text = 8
                                Case &H5
                                    begin += 1
                                    tempValue = readBuffer((begin + 3))
                                    tempValue = ((tempValue * 256) + readBuffer((begin + 2)))
                                    tempValue = ((tempValue * 256) + readBuffer((begin + 1)))
                                    tempValue = ((tempValue * 256) + readBuffer(begin))
                                    begin += 3
                                    ' A node ID above 255 is shown as 1.
                                    If (tempValue > 255) Then
                                        tempValue = 1
                                    End If
                                    Me.ListViewComm.Items.Item(0).SubItems.Item(1).Text = tempValue.ToString
                                Case &H6
                                    begin += 1
                                    tempValue1 = readBuffer((begin + 3))
                                    tempValue1 = ((tempValue1 * 256) + readBuffer((begin + 2)))
                                    tempValue1 = ((tempValue1 * 256) + readBuffer((begin + 1)))
                                    tempValue1 = ((tempValue1 * 256) + readBuffer(begin))
                                    begin += 3
                                    Me.ListViewComm.Items.Item(5).SubItems.Item(1).Text = tempValue1.ToString
                                    ' Field 6, the CAN baud rate, is the only field that ends the
                                    ' scan, so it is expected to come last.
                                    Exit Do
                            End Select
                        End If
                    Loop
                Case 2
                    len = readBuffer(14)
                    MapValueToRec(len, readBuffer, 15)
                Case 3
                    len = readBuffer(14)
                    MapValueToSend(len, readBuffer, 15)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Fills ListViewRec with mLen rows of 8-byte records. Each row shows a 4-byte ID with all four
    ''' bytes in hex, two decimal bytes, the address byte in hex without the "1" prefix used on the
    ''' send side, and one more decimal byte. Returns the last cell text, which is empty when mLen
    ''' is 0.
    ''' </summary>
    Public Function MapValueToRec(ByVal mLen As Integer, ByVal rbuf As Byte(), ByVal start As Short) As String
        Dim cellText As String = ""
        Dim pos As Integer = start
        Dim hexText As String = ""
        ListViewRec.Items.Clear()
        Dim i As Integer
        For i = 0 To mLen - 1
            ListViewRec.Items.Add((i + 1).ToString)
            cellText = ""
            hexText = myHex(rbuf(pos + 3))
            cellText &= hexText
            hexText = myHex(rbuf(pos + 2))
            cellText &= hexText
            hexText = myHex(rbuf(pos + 1))
            cellText &= hexText
            cellText &= myHex(rbuf(pos))
            pos += 4
            ListViewRec.Items(i).SubItems.Add(Trim(cellText))

            cellText = Str(rbuf(pos))
            ListViewRec.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = Str(rbuf(pos))
            ListViewRec.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = myHex(rbuf(pos))
            ListViewRec.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = Str(rbuf(pos))
            ListViewRec.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
        Next
        Return cellText
    End Function
    ''' <summary>
    ''' Fills ListViewSend with mLen rows, using the same 11-byte record layout as MapValueToStr2.
    ''' Unlike MapValueToStr2, it prints all four ID bytes. Returns the last cell text, the 16-bit
    ''' value of the final row, or an empty string when mLen is 0.
    ''' </summary>
    Public Function MapValueToSend(ByVal mLen As Integer, ByVal rbuf As Byte(), ByVal start As Short) As String
        Dim cellText As String = ""
        Dim pos As Integer = start
        Dim hexText As String = ""
        ListViewSend.Items.Clear()
        Dim i As Integer
        For i = 0 To mLen - 1
            ListViewSend.Items.Add((i + 1).ToString)
            cellText = ""
            hexText = myHex(rbuf(pos + 3))
            cellText &= hexText
            hexText = myHex(rbuf(pos + 2))
            cellText &= hexText
            hexText = myHex(rbuf(pos + 1))
            cellText &= hexText
            cellText &= myHex(rbuf(pos))
            pos += 4
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            cellText = Str(rbuf(pos))
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = Str(rbuf(pos))
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = "1" & myHex(rbuf(pos))
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = Str(rbuf(pos))
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = Str(rbuf(pos))
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            pos += 1
            cellText = Str(rbuf(pos + 1) * &H100 + rbuf(pos))
            ListViewSend.Items(i).SubItems.Add(Trim(cellText))

            pos += 2
        Next
        Return cellText
    End Function

    ''' <summary>
    ''' Copies the selected send row into the editors in the column order written by MapValueToSend.
    ''' For the three combos, any value below 1 selects index 0 and any other value selects index 1.
    ''' </summary>
    Private Sub ListViewSend_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewSend.SelectedIndexChanged

        Dim itemCol As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim itemRow As ListViewItem
        For Each itemRow In itemCol
            labSendGroup.Text = itemRow.SubItems(0).Text
            ' Setting this text raises txtSendID_TextChanged. It writes the same text back, so the
            ' row is not tinted.
            txtSendID.Text = itemRow.SubItems(1).Text
            cmbSendFormat.SelectedIndex = IIf(Val(itemRow.SubItems(2).Text) < 1, 0, 1)
            cmbSendType.SelectedIndex = IIf(Val(itemRow.SubItems(3).Text) < 1, 0, 1)
            txtSendAddr.Text = itemRow.SubItems(4).Text
            txtSendLen.Text = itemRow.SubItems(5).Text
            cmbSendTrace.SelectedIndex = IIf(Val(itemRow.SubItems(6).Text) < 1, 0, 1)
            txtSendTimer.Text = itemRow.SubItems(7).Text
        Next

    End Sub

    ''' <summary>
    ''' Copies the selected receive row into its editors in the column order written by
    ''' MapValueToRec. The format and type combos use the same below-1 rule as the send side.
    ''' </summary>
    Private Sub ListViewRec_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewRec.SelectedIndexChanged

        Dim itemCol As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim itemRow As ListViewItem
        For Each itemRow In itemCol
            labRecGroup.Text = itemRow.SubItems(0).Text
            txtRecID.Text = itemRow.SubItems(1).Text
            cmbRecFormat.SelectedIndex = IIf(Val(itemRow.SubItems(2).Text) < 1, 0, 1)
            cmbRecType.SelectedIndex = IIf(Val(itemRow.SubItems(3).Text) < 1, 0, 1)
            txtRecAddr.Text = itemRow.SubItems(4).Text
            txtRecLen.Text = itemRow.SubItems(5).Text

        Next

    End Sub

    ''' <summary>
    ''' Writes the text box into the ID column of each selected send row. The row is tinted with
    ''' UpdateColor only when the text actually changed.
    ''' </summary>
    Private Sub txtSendID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendID.TextChanged
        Dim itemCol As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim itemRow As ListViewItem
        Dim temp As String
        For Each itemRow In itemCol
            temp = itemRow.SubItems(1).Text
            itemRow.SubItems(1).Text = txtSendID.Text
            If (temp <> itemRow.SubItems(1).Text) Then
                itemRow.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the combo index as text in the format column. A row whose column holds "2" loads as
    ''' index 1, so it is rewritten as "1" and tinted. A row already holding "1" is left untinted.
    ''' </summary>
    Private Sub cmbSendFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendFormat.SelectedIndexChanged
        Dim itemCol As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim itemRow As ListViewItem
        Dim temp As String
        For Each itemRow In itemCol
            temp = itemRow.SubItems(2).Text
            itemRow.SubItems(2).Text = CStr(cmbSendFormat.SelectedIndex)
            If (temp <> itemRow.SubItems(2).Text) Then
                itemRow.BackColor = UpdateColor
            End If
        Next
    End Sub

End Class
