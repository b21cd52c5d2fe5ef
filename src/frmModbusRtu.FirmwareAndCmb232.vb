' Handles a device over the serial port: it uploads a binary image in 128-byte chunks, writes a
' fixed serial-number string and reads a hardware version. It also reads, edits and writes a block
' of settings held in mCFG. Every exchange follows one pattern: reset inBufIndex, purge the
' transmit buffer, write a frame through moRS232, then poll inBuf and inBufIndex in a
' sleep-plus-DoEvents loop counted by RecWaitTimer until enough bytes arrive or the count runs
' out. mCFG is shared by all the settings code: ReadCFG fills it from a reply, ShowCFG pushes it
' into the controls, the controls' change handlers write each value back into its slot, and
' btnWrite_Click sends the slots and compares the echo. ReadCFG and btnWrite_Click accept replies
' only when HardVer is above 200, and ReadOldVer is what sets HardVer from the device's reply.
Imports System.IO
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns True only after the device has acknowledged the start frame, every data packet and
    ''' the end frame. Cancelling the dialog or an ArgumentException while reading returns False
    ''' silently. A timeout or a wrong reply header returns False after a message box. The three
    ''' exchanges use command bytes 1, 2 and 3 after the leading &amp;HA, and each reply is matched
    ''' only on its first two bytes.
    ''' </summary>
    Public Function downApp() As Boolean
        Dim i, k As Integer
        Dim length As Integer
        Dim packLEN As Byte
        Dim ptr As UShort
        Dim lastPack As Byte
        Dim tBuf() As Byte
        ' The image is read into this fixed buffer with indices 0 to 40960, so the file must be at
        ' most 40961 bytes; a larger one does not fit and the upload returns False. That total
        ' fits in ptr as a UShort.
        Dim app(40960) As Byte

        Me.OpenFileDialog1.InitialDirectory = Application.StartupPath
        Me.OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
        Me.OpenFileDialog1.FilterIndex = 2
        Me.OpenFileDialog1.RestoreDirectory = True
        Me.OpenFileDialog1.FileName = ""

        If Me.OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Dim fs As FileStream

            fs = File.OpenRead(Me.OpenFileDialog1.FileName)
            Try
                ' length, not the size of app, bounds every later copy, so bytes in app after the
                ' image are never sent.
                length = CInt(fs.Length)
                fs.Read(app, 0, length)
            Catch ex As ArgumentException
                Return False
            Finally
                fs.Close()
            End Try
        Else
            Return False
        End If

        ' Start frame: &HA, command 1, then eight zero bytes, 10 bytes in all; the device must
        ' answer with at least 10 bytes starting &HA &H1.
        ReDim tBuf(9)
        tBuf(0) = &HA
        tBuf(1) = &H1
        tBuf(2) = &H0
        tBuf(3) = &H0
        tBuf(4) = &H0
        tBuf(5) = &H0
        tBuf(6) = &H0
        tBuf(7) = &H0
        tBuf(8) = &H0
        tBuf(9) = &H0
        ' inBufIndex is cleared before the write so only bytes counted after this frame make up
        ' the reply; the loop below only reads inBuf and inBufIndex, so it can succeed only if
        ' they advance while DoEvents runs.
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(tBuf)
        ' RecWaitTimer counts polling passes of about 1 ms each; reaching 500 ends the upload, so
        ' the For bound of 1000 is never reached and the wait lasts at least about half a second.
        RecWaitTimer = 0
        For i = 1 To 1000
            System.Threading.Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()

            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("down Device app Fault!")
                Exit Function
            End If
            ' Once ten bytes are in, any other header aborts at once instead of waiting for more
            ' data.
            If inBufIndex >= 10 Then
                If inBuf(0) = &HA And inBuf(1) = &H1 Then
                Else
                    MsgBox("down Device app Fault!")
                    Exit Function
                End If
                Exit For
            End If
        Next i

        ' ptr is the running byte offset sent in each packet and, after the loop, the total number
        ' of bytes sent; each packet is a 5-byte header plus up to 128 data bytes, so tBuf is 133
        ' bytes.
        ptr = 0
        lastPack = 0
        packLEN = 128
        ReDim tBuf(packLEN + 5 - 1)
        ' The loop runs at most length \ 128 + 1 times and stops at the packet marked last. For
        ' length 300, i = 0 and 1 send 128 bytes each and i = 2 sends 300 - 256 = 44 and sets
        ' lastPack. For length 256 the test fails at i = 1, so that packet carries 128 bytes and
        ' is the last, and i = 2 never runs.
        For i = 0 To length \ packLEN
            tBuf(0) = &HA
            tBuf(1) = &H2
            ' The offset goes low byte first, the opposite of the high-first CRC order in the
            ' settings frames.
            tBuf(2) = ptr Mod 256
            tBuf(3) = ptr \ 256
            ' A packet is full while more than 128 bytes remain after it; otherwise it takes the
            ' remainder, 1 to 128 bytes for a non-empty image, and is flagged last.
            If length - packLEN > i * packLEN Then
                tBuf(4) = packLEN
            Else
                tBuf(4) = length - i * packLEN
                lastPack = 1
            End If
            ptr = ptr + tBuf(4)
            ' Only the count in tBuf(4) is copied, but the frame is always written at its full 133
            ' bytes, so in a short last packet the bytes past the count keep earlier content.
            For k = 0 To tBuf(4) - 1
                tBuf(5 + k) = app(k + (i * packLEN))
            Next
            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(tBuf)
            RecWaitTimer = 0
            For k = 1 To 1000
                System.Threading.Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()

                RecWaitTimer = RecWaitTimer + 1
                If RecWaitTimer >= 500 Then
                    MsgBox("down Device app Fault!")
                    Exit Function
                End If
                ' The acknowledgement must be at least a full packet length, 133 bytes, headed &HA
                ' &H2.
                If inBufIndex >= (packLEN + 5) Then
                    If inBuf(0) = &HA And inBuf(1) = &H2 Then
                    Else
                        MsgBox("down Device app Fault!")
                        Exit Function
                    End If
                    Exit For
                End If
            Next k
            ' Each acknowledged packet is followed by a further 100 ms pause before the next one.
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
            ' Leaving on the last packet before the progress update means the division below runs
            ' only when length \ 128 is at least 1, because any image under 128 bytes is a single
            ' last packet. For length 300 the bar shows 0% and then 50%.
            If lastPack = 1 Then Exit For
            Me.ProgressBar1.Value = (i * 100) / (length \ packLEN)
            Me.labProcess.Text = Me.ProgressBar1.Value.ToString + "%"
        Next i
        ' One-second pause before the end frame.
        System.Threading.Thread.Sleep(1000)
        System.Windows.Forms.Application.DoEvents()

        ' End frame: command 3 carrying the total byte count ptr, low byte first; for a 300-byte
        ' image bytes 2 and 3 are 44 and 1.
        ReDim tBuf(9)
        tBuf(0) = &HA
        tBuf(1) = &H3
        tBuf(2) = ptr Mod 256
        tBuf(3) = ptr \ 256
        tBuf(4) = &H0
        tBuf(5) = &H0
        tBuf(6) = &H0
        tBuf(7) = &H0
        tBuf(8) = &H0
        tBuf(9) = &H0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(tBuf)
        RecWaitTimer = 0
        For i = 1 To 1000
            System.Threading.Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()

            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("down Device app Fault!")
                Exit Function
            End If
            If inBufIndex >= 10 Then
                If inBuf(0) = &HA And inBuf(1) = &H3 Then
                Else
                    MsgBox("down Device app Fault!")
                    Exit Function
                End If
                Exit For
            End If
        Next i

        ' 100% is shown only once the end frame's reply has been accepted.
        Me.ProgressBar1.Value = 100
        Me.labProcess.Text = "100%"
        Return True
    End Function

    Private Sub frmModbusRtu_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeEnd
    End Sub


    ''' <summary>
    ''' Sends a 19-byte frame: &amp;HA, command 5, &amp;H10 (equal to the 16 characters that
    ''' follow), then dat as one character code per byte. Success needs at least 19 reply bytes
    ''' headed &amp;HA &amp;H5. With 5 ms sleeps the 500-pass limit is about 2.5 seconds, and the
    ''' success box is reached only through Exit For.
    ''' </summary>
    Private Sub btnWriteSn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWriteSn.Click
        Dim i As Integer
        Dim tBuf(18) As Byte
        Dim dat As String = "UGP3152115071001"
        tBuf(0) = &HA
        tBuf(1) = &H5
        tBuf(2) = &H10

        For i = 0 To 15
            ' Mid is 1-based, hence i + 1.
            tBuf(3 + i) = Asc(Mid(dat, i + 1, 1))
        Next
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(tBuf)
        RecWaitTimer = 0
        For i = 1 To 1000
            System.Threading.Thread.Sleep(5)
            System.Windows.Forms.Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("Write Sn Overtime!")
                Exit Sub
            End If
            If inBufIndex >= 19 Then
                If inBuf(0) = &HA And inBuf(1) = &H5 Then
                Else
                    MsgBox("Write SN Fault!")
                    Exit Sub
                End If
                Exit For
            End If
        Next i
        MsgBox("Write SN Success")

    End Sub


    ''' <summary>
    ''' Appends a CRC over the first four bytes of vVer, high byte into vVer(4) and low into
    ''' vVer(5), then sends vVer.
    ''' </summary>
    Public Function ReadOldVer() As Boolean
        Dim i As Int32, CRC As Integer
        CRC = CRC16(vVer, 4)
        vVer(4) = (CRC \ 256)
        vVer(5) = (CRC Mod 256)
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vVer)
        RecWaitTimer = 0
        ' Unlike the upload, this wait does not end when data arrives: it always runs its 50
        ' passes of 10 ms, about half a second, and checks the reply afterwards.
        For i = 1 To 100
            System.Threading.Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 50 Then Exit For
        Next i
        ' A reply of at least 7 bytes that passes CHKPage and has function &H12 sets HardVer from
        ' bytes 2 and 3, high byte first. For example, 0 and 201 give 201, shown as 2.01, while
        ' 200 is shown as 2. On any other reply HardVer keeps its previous value.
        If inBufIndex >= 7 Then
            If CHKPage(inBuf, inBufIndex) > 0 Then
                If inBuf(1) = &H12 Then
                    HardVer = inBuf(2) * 256 + inBuf(3)
                    Me.labVer.Text = Microsoft.VisualBasic.Format(HardVer / 100, "###0.##")
                    Return True
                End If
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Uses the same send-and-fixed-wait pattern as ReadOldVer, with vRead. The reply counts only
    ''' when HardVer is above 200, exactly 31 bytes arrived, CHKPage passes and the function byte is
    ''' &amp;H13. The settings then start at inBuf(2), the same positions they take in the frame
    ''' btnWrite_Click sends. They are copied into mCFG and shown.
    ''' </summary>
    Public Function ReadCFG() As Boolean
        Dim i As Int32, CRC As Integer

        inBufIndex = 0
        CRC = CRC16(vRead, 4)
        vRead(4) = (CRC \ 256)
        vRead(5) = (CRC Mod 256)
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vRead)
        RecWaitTimer = 0
        For i = 1 To 100
            System.Threading.Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 50 Then Exit For
        Next i
        If HardVer > 200 Then
            ' A reply with extra bytes fails this equality test just as a short one does.
            If inBufIndex = 31 Then
                If CHKPage(inBuf, inBufIndex) > 0 Then
                    If inBuf(1) = &H13 Then
                        For i = 0 To RS232_CFG_LEN_VER201 - 1
                            mCFG(i) = inBuf(i + 2)
                        Next i

                        ShowCFG()
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stored combo values are 1-based, so a stored 1 selects index 0. Each assignment that changes
    ''' a control raises its handler, which writes the value back into the same mCFG slot; for
    ''' cmbMode it also sets which controls are enabled. An exception, such as a stored value beyond
    ''' a combo's items or outside a NumericUpDown's range, shows an error box and leaves the later
    ''' controls unchanged.
    ''' </summary>
    Public Sub ShowCFG()
        Try
            Dim str As String = ""
            Me.cmbMode.SelectedIndex = mCFG(0) - 1
            Me.cmbDirect.SelectedIndex = mCFG(1) - 1

            Me.chkEnableInfo.Checked = (mCFG(2) <> 0)
            Me.chkEnableID.Checked = (mCFG(3) <> 0)

            Me.nudOffSetAddr.Value = mCFG(4)
            Me.nudAddrLen.Value = mCFG(5)
            Me.nudIntervalNUM.Value = mCFG(6)

            Me.cmbRS232Baud.SelectedIndex = mCFG(7) - 1
            Me.cmbCanBaud.SelectedIndex = mCFG(8) - 1
            Me.cmbType.SelectedIndex = mCFG(9) - 1

            ' Four-byte fields are shown highest slot first, matching txtSendSign_TextChanged,
            ' which puts the last token into slot 10; slots 10 to 13 holding 1, 0, 0, 0 show as 00
            ' 00 00 01 with a trailing space.
            For i As Integer = 0 To 3
                str = str & String.Format("{0:X2} ", mCFG(13 - i))
            Next
            Me.txtSendSign.Text = str

            Me.cmbFilterMode.SelectedIndex = mCFG(14) - 1
            Me.chkEnableFilter.Checked = (mCFG(15) <> 0)

            str = ""
            For i As Integer = 0 To 3
                str = str & String.Format("{0:X2} ", mCFG(19 - i))
            Next
            Me.txtFilterMask.Text = str

            str = ""
            For i As Integer = 0 To 3
                str = str & String.Format("{0:X2} ", mCFG(23 - i))
            Next
            Me.txtFilterID.Text = str

            ' Single-byte marker fields are shown as two hex digits, trimmed of the format's
            ' trailing space.
            Me.txtStartSign.Text = Trim(String.Format("{0:X2} ", mCFG(24)))
            Me.txtEndSign.Text = Trim(String.Format("{0:X2} ", mCFG(25)))
        Catch ex As Exception
            MsgBox("读Flash错误!")
            Exit Sub
        End Try
    End Sub

    Private Sub btnDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        SetDefault()
    End Sub

    ''' <summary>
    ''' Resets slots 0 to 23 of mCFG, then the controls. Where a control's value actually changes,
    ''' its handler rewrites its slot from the control. Slots 24 and 25 change only through the
    ''' txtStartSign and txtEndSign handlers, which run only if the text really changes to "00".
    ''' </summary>
    Public Sub SetDefault()
        mCFG(0) = 1                 '0-Modbus Master
        mCFG(1) = 1                 '1-RS232 --> RS485
        mCFG(2) = 1                 '2-附加发送额外信息, DI, 0 = 不支持, 1 = 支持
        mCFG(3) = 1                 '3-附加发送字节来源, DI, 0 = 不支持, 1 = 支持
        mCFG(4) = 1                 '4-数据起始字节
        mCFG(5) = 2                 '5-数据长度
        mCFG(6) = 2                 '6-两帧数据的最小间隔发送帧数
        mCFG(7) = 2                 '7-RS232波特率
        mCFG(8) = 1                 '8-CAN通讯波特率
        mCFG(9) = 1                 '9-ModBus设备物理地址
        mCFG(10) = 1                '10-ModBus帧功能码
        mCFG(11) = 0                '11-ModBus数据帧起始地址高字节
        mCFG(12) = 0                '12-ModBus数据帧起始地址低字节
        mCFG(13) = 0                '13-ModBus寄存器数据格式(标准)
        mCFG(14) = 1                'FilterMode
        mCFG(15) = 0                'filterEmble
        mCFG(16) = 0
        mCFG(17) = 0
        mCFG(18) = 0
        mCFG(19) = 0
        mCFG(20) = 0
        mCFG(21) = 0
        mCFG(22) = 0
        mCFG(23) = 0


        Me.cmbMode.SelectedIndex = 0                        '0-Modbus Master
        Me.cmbDirect.SelectedIndex = 0                      '1-RS232 --> RS485
        Me.chkEnableInfo.Checked = True                     '2-附加发送额外信息, DI, 0 = 不支持, 1 = 支持
        Me.chkEnableID.Checked = True                       '3-附加发送字节来源, DI, 0 = 不支持, 1 = 支持
        Me.nudOffSetAddr.Value = 1                          '4-数据起始字节
        Me.nudAddrLen.Value = 2                             '5-数据长度
        Me.nudIntervalNUM.Value = 2                         '6-两帧数据的最小间隔发送帧数
        Me.cmbRS232Baud.SelectedIndex = 1                   '7-RS232波特率
        Me.cmbCanBaud.SelectedIndex = 0                     '8-CAN通讯波特率
        Me.cmbType.SelectedIndex = 0                        '9-ModBus设备物理地址
        Me.txtSendSign.Text = "00 00 00 01"                 '10-ModBus帧功能码
        Me.cmbFilterMode.SelectedIndex = 0                  'FilterMode
        Me.chkEnableFilter.Checked = False                  'filterEmble
        Me.txtFilterMask.Text = "00 00 00 00"
        Me.txtFilterID.Text = "00 00 00 00"
        Me.txtStartSign.Text = "00"
        Me.txtEndSign.Text = "00"

    End Sub

    ''' <summary>
    ''' The read always fails unless HardVer is already above 200.
    ''' </summary>
    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRead.Click
        If ReadCFG() = False Then
            MsgBox("读取参数失败！")
        Else
            MsgBox("读取参数成功！")
        End If
    End Sub

    ''' <summary>
    ''' Sends mCFG as a 31-byte frame and polls up to 100 passes of 10 ms, about a second, for the
    ''' echo. The echo counts only with HardVer above 200, exactly 31 bytes, a passing CHKPage and
    ''' function &amp;H16. Each setting in it must equal mCFG, and the first differing byte is
    ''' reported as failure at once. A timeout, or a reply that never meets these tests, falls
    ''' through to the same failure box.
    ''' </summary>
    Private Sub btnWrite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        Dim i, j As Int32, CRC As Integer
        ' The frame is address 1, function 0x06, the 26 settings, a CRC over those 28 bytes high
        ' byte first, and the end byte &H1B in byte 30, so vWrite must hold 31 bytes.
        vWrite(0) = 1
        vWrite(1) = &H6
        For i = 0 To RS232_CFG_LEN_VER201 - 1
            vWrite(i + 2) = mCFG(i)
        Next i
        CRC = CRC16(vWrite, 28)
        ' Shift and mask give the same high-then-low order as \ 256 and Mod 256 in ReadCFG.
        vWrite(28) = (CRC >> 8)
        vWrite(29) = (CRC And &HFF)
        vWrite(30) = &H1B
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vWrite)
        RecWaitTimer = 0
        For i = 1 To 500
            System.Threading.Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 100 Then Exit For
            ' The test runs on every pass, so while bytes are still arriving the count misses 31
            ' and the loop simply polls again.
            If HardVer > 200 Then
                If inBufIndex = 31 Then
                    If CHKPage(inBuf, inBufIndex) > 0 Then
                        If inBuf(1) = &H16 Then
                            For j = 0 To RS232_CFG_LEN_VER201 - 1
                                If mCFG(j) <> inBuf(j + 2) Then
                                    MsgBox("设置参数失败！")
                                    Exit Sub
                                End If
                            Next j

                            MsgBox("设置参数成功！")
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next i
        MsgBox("设置参数失败！")
    End Sub

    ''' <summary>
    ''' The mode slot is the index plus one. Value 1 enables the extra-info, ID and send-sign
    ''' controls, and 2 enables offset, length and interval. Any other value, including 0 from a
    ''' cleared selection, enables the start and end sign controls. Every branch sets all the same
    ''' controls, so nothing from an earlier mode stays enabled.
    ''' </summary>
    Private Sub cmbMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMode.SelectedIndexChanged
        mCFG(0) = Me.cmbMode.SelectedIndex + 1
        If mCFG(0) = 1 Then
            Me.chkEnableInfo.Enabled = True
            Me.chkEnableID.Enabled = True
            Me.labPosition.Enabled = False
            Me.labOffset.Enabled = False
            Me.nudOffSetAddr.Enabled = False
            Me.labLen.Enabled = False
            Me.nudAddrLen.Enabled = False
            Me.labInterval.Enabled = False
            Me.nudIntervalNUM.Enabled = False
            Me.labInterval2.Enabled = False
            Me.labSendSign.Enabled = True
            Me.txtSendSign.Enabled = True
            Me.labHEX.Enabled = True
            Me.labStartSign.Enabled = False
            Me.txtStartSign.Enabled = False
            Me.labEndSign.Enabled = False
            Me.txtEndSign.Enabled = False
            Me.labStartSignHEX.Enabled = False
            Me.labEndSignHEX.Enabled = False
        ElseIf mCFG(0) = 2 Then
            Me.chkEnableInfo.Enabled = False
            Me.chkEnableID.Enabled = False
            Me.labPosition.Enabled = True
            Me.labOffset.Enabled = True
            Me.nudOffSetAddr.Enabled = True
            Me.labLen.Enabled = True
            Me.nudAddrLen.Enabled = True
            Me.labInterval.Enabled = True
            Me.nudIntervalNUM.Enabled = True
            Me.labInterval2.Enabled = True
            Me.labSendSign.Enabled = False
            Me.txtSendSign.Enabled = False
            Me.labHEX.Enabled = False
            Me.labStartSign.Enabled = False
            Me.txtStartSign.Enabled = False
            Me.labEndSign.Enabled = False
            Me.txtEndSign.Enabled = False
            Me.labStartSignHEX.Enabled = False
            Me.labEndSignHEX.Enabled = False
        Else
            Me.chkEnableInfo.Enabled = False
            Me.chkEnableID.Enabled = False
            Me.labPosition.Enabled = False
            Me.labOffset.Enabled = False
            Me.nudOffSetAddr.Enabled = False
            Me.labLen.Enabled = False
            Me.nudAddrLen.Enabled = False
            Me.labInterval.Enabled = False
            Me.nudIntervalNUM.Enabled = False
            Me.labInterval2.Enabled = False
            Me.labSendSign.Enabled = False
            Me.txtSendSign.Enabled = False
            Me.labHEX.Enabled = False
            Me.labStartSign.Enabled = True
            Me.txtStartSign.Enabled = True
            Me.labEndSign.Enabled = True
            Me.txtEndSign.Enabled = True
            Me.labStartSignHEX.Enabled = True
            Me.labEndSignHEX.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Like the other combo handlers, stores the index plus one, the form ShowCFG expects when it
    ''' subtracts one.
    ''' </summary>
    Private Sub cmbDirect_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDirect.SelectedIndexChanged
        mCFG(1) = (Me.cmbDirect.SelectedIndex + 1)
    End Sub

    ''' <summary>
    ''' Checked maps to 1 and unchecked to 0; ShowCFG treats any nonzero value as checked.
    ''' </summary>
    Private Sub chkEnableInfo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnableInfo.CheckedChanged
        mCFG(2) = IIf(Me.chkEnableInfo.Checked = True, 1, 0)
    End Sub

    Private Sub chkEnableID_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnableID.CheckedChanged
        mCFG(3) = IIf(Me.chkEnableID.Checked = True, 1, 0)
    End Sub

    Private Sub nudOffSetAddr_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudOffSetAddr.ValueChanged
        mCFG(4) = Me.nudOffSetAddr.Value
    End Sub

    Private Sub nudAddrLen_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudAddrLen.ValueChanged
        mCFG(5) = Me.nudAddrLen.Value
    End Sub

    Private Sub nudIntervalNUM_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudIntervalNUM.ValueChanged
        mCFG(6) = Me.nudIntervalNUM.Value
    End Sub

    ''' <summary>
    ''' Assigning the trimmed text raises TextChanged again only if trimming changed it, and the
    ''' second pass finds nothing to trim. Text that CHKdat rejects shows a box and leaves mCFG(24)
    ''' at its previous value.
    ''' </summary>
    Private Sub txtStartSign_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStartSign.TextChanged
        Me.txtStartSign.Text = Trim(Me.txtStartSign.Text)
        If CHKdat(Me.txtStartSign.Text.ToUpper) = True Then
            mCFG(24) = HexToDec(Me.txtStartSign.Text.ToUpper)
        Else
            MsgBox("数据格式错误！")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Same handling for the end marker in mCFG(25).
    ''' </summary>
    Private Sub txtEndSign_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEndSign.TextChanged
        Me.txtEndSign.Text = Trim(Me.txtEndSign.Text)
        If CHKdat(Me.txtEndSign.Text.ToUpper) = True Then
            mCFG(25) = HexToDec(Me.txtEndSign.Text.ToUpper)
        Else
            MsgBox("数据格式错误！")
            Exit Sub
        End If
    End Sub


    Private Sub cmbRS232Baud_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbRS232Baud.SelectedIndexChanged
        mCFG(7) = Me.cmbRS232Baud.SelectedIndex + 1
    End Sub

    Private Sub cmbCanBaud_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCanBaud.SelectedIndexChanged
        mCFG(8) = Me.cmbCanBaud.SelectedIndex + 1
    End Sub

    Private Sub cmbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbType.SelectedIndexChanged
        mCFG(9) = Me.cmbType.SelectedIndex + 1
    End Sub

    Private Sub txtSendSign_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSendSign.TextChanged
        Dim s As String = Me.txtSendSign.Text.ToUpper
        Dim strs() As String
        Dim i As Integer
        s = s.Trim(" ")
        ' The last token goes to mCFG(10). Fewer than four tokens update only the low slots and
        ' keep the rest. A bad token, or a fifth one, stops the loop after the earlier slots are
        ' already written.
        strs = s.Split(" ")
        For i = 0 To strs.Length - 1
            If i < 4 AndAlso CHKdat(strs(strs.Length - 1 - i)) = True Then
                mCFG(10 + i) = HexToDec(strs(strs.Length - 1 - i))
            Else
                MsgBox("数据格式错误！")
                Exit Sub
            End If
        Next i
    End Sub

    Private Sub cmbFilterMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFilterMode.SelectedIndexChanged
        mCFG(14) = Me.cmbFilterMode.SelectedIndex + 1
    End Sub

    Private Sub chkEnableFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnableFilter.CheckedChanged
        mCFG(15) = IIf(Me.chkEnableFilter.Checked = True, 1, 0)
    End Sub

    Private Sub txtFilterMask_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilterMask.TextChanged
        Dim s As String = Me.txtFilterMask.Text.ToUpper
        Dim strs() As String
        Dim i As Integer
        s = s.Trim(" ")
        ' Same token handling as txtSendSign_TextChanged, filling slots 16 to 19 with the last
        ' token in slot 16.
        strs = s.Split(" ")
        For i = 0 To strs.Length - 1
            If i < 4 AndAlso CHKdat(strs(strs.Length - 1 - i)) = True Then
                mCFG(16 + i) = HexToDec(strs(strs.Length - 1 - i))
            Else
                MsgBox("数据格式错误！")
                Exit Sub
            End If
        Next i
    End Sub

    Private Sub txtFilterID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilterID.TextChanged
        Dim s As String = Me.txtFilterID.Text.ToUpper
        Dim strs() As String
        Dim i As Integer
        s = s.Trim(" ")
        strs = s.Split(" ")
        For i = 0 To strs.Length - 1
            If i < 4 AndAlso CHKdat(strs(strs.Length - 1 - i)) = True Then
                ' Same token order, with slots 20 to 23.
                mCFG(20 + i) = HexToDec(strs(strs.Length - 1 - i))
            Else
                MsgBox("数据格式错误！")
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Applies an edit to each selected row of ListViewComm and marks changed rows with
    ''' UpdateColor. For the two baud rows the new value is the combo's index, compared numerically
    ''' with the row's text, so CDbl needs that text to be a number. Every other row takes
    ''' txtComEdit's text, compared as a string. Rows whose value is unchanged keep their colour.
    ''' </summary>
    Private Sub cmbComm_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbComm.SelectedIndexChanged
        Dim selItems As ListView.SelectedListViewItemCollection
        Dim item As ListViewItem
        selItems = ListViewComm.SelectedItems
        For Each item In selItems
            If item.SubItems(0).Text = "RS233/485 Baud" Then
                Dim SelectedBaud As Integer = Me.cmbComm.SelectedIndex
                If SelectedBaud <> CDbl(item.SubItems(1).Text) Then
                    item.BackColor = UpdateColor
                    item.SubItems(1).Text = Me.cmbComm.SelectedIndex.ToString
                End If
            ElseIf item.SubItems(0).Text = "CAN Baudrate" Then
                Dim SelectedBaud As Integer = Me.cmbComm.SelectedIndex
                If SelectedBaud <> CDbl(item.SubItems(1).Text) Then
                    item.BackColor = UpdateColor
                    item.SubItems(1).Text = Me.cmbComm.SelectedIndex.ToString
                End If
            Else
                Dim oldText As String = item.SubItems(1).Text
                If oldText <> Me.txtComEdit.Text Then
                    item.BackColor = UpdateColor
                    item.SubItems(1).Text = Me.txtComEdit.Text
                End If
            End If
        Next
    End Sub

End Class
