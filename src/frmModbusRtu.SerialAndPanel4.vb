' Drives a serial configuration link to a device, and shows and edits its network settings and two
' entry tables on the form. OpenCOM opens the port at 57600 8N1 and starts RecData_Thread, which
' keeps appending received bytes to inBuf and readBuffer at inBufIndex. Every sender resets
' inBufIndex to 0 before writing, so each reply is laid out from offset 0. Requests are 13-byte
' frames: the ASCII text CONFIG_GET or CONFIG_SET, two zero bytes, then a section number (1
' network, 2 or 3 entry tables), with any payload after them. The read handlers wait up to four
' seconds for RecOK, which doRead sets, and decode readBuffer only when it begins with CONFIG_ACK.
' Table text and the 8-byte binary entries are converted both ways by GetMapValue and
' MapValueToStr.
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets

Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Runs for the life of the form and has no exit of its own; only the Abort calls in Connect
    ''' and FormClosing stop it. Each pass sleeps 1 ms, then drains the port in reads of up to 100
    ''' bytes.
    ''' </summary>
    Private Sub RecData_Thread()
        While 1 = 1
            Thread.Sleep(1)
            If moRS232.IsOpen Then
                While moRS232.Read(100) > 0
                    Dim myStream() As Byte = moRS232.InputStream
                    If myStream.Length > 0 Then
                        ' Every incoming chunk zeroes RecWaitTimer, which Connect counts up while
                        ' it waits.
                        RecWaitTimer = 0
                        ' Room is bounded by the shorter of the two buffers, so both copies stay
                        ' in range, and bytes beyond it are dropped until a sender resets
                        ' inBufIndex. Example: buffers of 100 and 200 bytes with inBufIndex 96
                        ' leave room 4, so a 10-byte chunk keeps only its first 4 bytes.
                        Dim room As Integer = Math.Min(inBuf.Length, readBuffer.Length) - inBufIndex
                        Dim count As Integer = Math.Min(myStream.Length, Math.Max(room, 0))
                        For i As Integer = 0 To count - 1
                            inBuf(inBufIndex + i) = myStream(i)
                            readBuffer(inBufIndex + i) = myStream(i)
                        Next
                        inBufIndex += count
                    End If
                End While
            End If
        End While

    End Sub
    ''' <summary>
    ''' Sets RecOK when the first ten received bytes spell CONFIG_ACK. The wait loops in GetIP and
    ''' the read handlers end early only through this flag.
    ''' </summary>
    Public Sub doRead()
        Dim icnt As Integer
        Dim tempStr As String

        tempStr = ""
        ' Nothing is compared until at least one byte has arrived since inBufIndex was last reset.
        If inBufIndex > 0 Then
            tempStr = ""
            For icnt = 0 To 9
                tempStr &= Chr(readBuffer(icnt))
            Next icnt
            If tempStr = "CONFIG_ACK" Then
                RecOK = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any exception while setting up or opening the port is reported in a message box that names
    ''' the port number, and is not passed on. Callers therefore test moRS232.IsOpen afterwards, as
    ''' Connect does.
    ''' </summary>
    Public Sub OpenCOM(ByVal mComNum As Integer)
        Try

            With moRS232

                .Port = mComNum
                .BaudRate = 57600
                .DataBit = 8
                .StopBit = Rs232.DataStopBit.StopBit_1
                .Parity = Rs232.DataParity.Parity_None
                .Timeout = 100
            End With


            moRS232.Open()
            moRS232.Dtr = False
            moRS232.Rts = False
            ' The receive thread is started only once the port has actually opened.
            If moRS232.IsOpen Then
                RecDataThread = New Thread(New ThreadStart(AddressOf Me.RecData_Thread))
                RecDataThread.Start()
            End If
        Catch ex As Exception
            MsgBox("打开 COM" + mComNum.ToString + "口失败")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the port, sends vOpen with its CRC and waits for a reply. Success needs at least 16
    ''' bytes beginning 0A 04; the eleven bytes from offset 5 then become mdeviceSn, so a reconnect
    ''' shows the serial number once. On failure the receive thread is aborted and the port closed.
    ''' </summary>
    Public Function Connect(ByVal mComNum As Integer) As Boolean
        Dim j, k As Integer
        Dim crcNum As Integer
        OpenCOM(mComNum)


        If moRS232.IsOpen Then
            ' The CRC covers the first eight bytes of vOpen and is stored in bytes 8 and 9, high
            ' byte first. For example, a result of &H1234 stores &H12, then &H34.
            crcNum = CRC16(vOpen, 8)
            vOpen(8) = crcNum \ 256
            vOpen(9) = crcNum Mod 256
            ' Resetting inBufIndex before the write makes the reply land from offset 0 of inBuf,
            ' which the checks below index directly.
            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(vOpen)
            RecWaitTimer = 0
            ' The wait lasts at most READ_BUFFER_SIZE passes of about 1 ms each, plus whatever
            ' DoEvents takes; DoEvents keeps the form responsive meanwhile. The receive thread
            ' zeroes RecWaitTimer on every chunk, so its exit fires only if no data arrives during
            ' the whole wait.
            For j = 1 To READ_BUFFER_SIZE

                Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer += 1
                If RecWaitTimer >= READ_BUFFER_SIZE Then
                    Exit For
                End If

                ' Sixteen bytes are needed so that offsets 5 to 15, read for the serial number,
                ' have all arrived.
                If inBufIndex >= 16 Then


                    If inBuf(0) = &HA And inBuf(1) = &H4 Then
                        mdeviceSn = ""
                        For k = 0 To 10
                            mdeviceSn &= Chr(inBuf(5 + k))
                        Next

                        Return True
                    End If
                End If

            Next
            MsgBox("连接设备失败")
            If moRS232.IsOpen Then
                ' The thread must be aborted because RecData_Thread never leaves its loop by
                ' itself.
                RecDataThread.Abort()

                moRS232.Close()
            End If
        Else
            MsgBox("打开 COM" + mComNum.ToString + "口失败")
        End If
        Return False
    End Function
    ''' <summary>
    ''' Copies the first mLen bytes of sendBytes into sendTmp and writes only that slice, so callers
    ''' can pass a larger buffer along with its used length. Nothing is copied or sent while the
    ''' port is closed.
    ''' </summary>
    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean
        Dim icnt As Integer

        If moRS232.IsOpen Then
            ReDim sendTmp(mLen - 1)
            For icnt = 0 To mLen - 1
                sendTmp(icnt) = sendBytes(icnt)
            Next

            ' inBufIndex is reset before the write so the reply is stored from offset 0, where
            ' doRead and the read handlers look for CONFIG_ACK.
            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(sendTmp)

        End If
    End Function
    ''' <summary>
    ''' Asks for section 1 with a bare 13-byte CONFIG_GET frame, and fills the IP, mask, gateway and
    ''' CAN baud boxes from the acknowledgement.
    ''' </summary>
    Private Sub GetIP()
        Dim mBuf(100) As Byte
        Dim icnt As Int16
        Dim start As Date
        Dim mSpan As TimeSpan
        ' The header is the same for every request here: ten ASCII bytes at 0 to 9, zero bytes at
        ' 10 and 11, and the section number at 12.
        mBuf(0) = Asc("C")
        mBuf(1) = Asc("O")
        mBuf(2) = Asc("N")
        mBuf(3) = Asc("F")
        mBuf(4) = Asc("I")
        mBuf(5) = Asc("G")
        mBuf(6) = Asc("_")
        mBuf(7) = Asc("G")
        mBuf(8) = Asc("E")
        mBuf(9) = Asc("T")
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(12) = 1
        SendData(mBuf, 0, 13)
        ' Cleared after sending, so an earlier acknowledgement does not end this wait.
        RecOK = False
        ' Polls every 9 ms for up to 4000 ms. On timeout the socket of mTcp is closed, and the
        ' decoding below still runs on whatever readBuffer holds.
        start = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            mSpan = Now - start
            If RecOK = True Then
                Exit Do

            End If
            If mSpan.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Do
            End If
        Loop
        Dim tempStr As String
        tempStr = ""
        For icnt = 0 To 9
            tempStr &= Chr(readBuffer(icnt))
        Next icnt
        Dim vInt, code As Integer
        Dim sip, smask, sgateway As String
        Dim vBaud As Long
        vInt = 0
        sip = ""
        smask = ""
        sgateway = ""
        vBaud = 0
        ' The text boxes change only when readBuffer starts with CONFIG_ACK.
        If tempStr = "CONFIG_ACK" Then
            Dim j, k As Integer
            ' Byte 12 of the reply selects how the payload is read.
            Select Case readBuffer(12)
                Case 1

                    ' Scanning really starts at 14, because the loop increments before each read.
                    ' A byte other than 5 is skipped singly. A 5 is followed by a kind byte (3 IP,
                    ' 4 mask, 5 gateway, 6 CAN baud) and four data bytes, the same layout
                    ' btnSetBase writes.
                    vInt = 13

                    ' The bound keeps the furthest read, the last data byte at the entry index
                    ' plus 6, inside readBuffer.
                    While vInt + 6 < readBuffer.Length
                        vInt += 1
                        code = readBuffer(vInt)
                        If code = 5 Then
                            vInt += 1
                            Select Case readBuffer(vInt)
                                Case 3
                                    vInt += 1
                                    ' Str puts a space before each non-negative number, so an
                                    ' address reads like " 10. 0. 0. 2". btnSetBase parses it back
                                    ' with Val, which ignores the spaces.
                                    sip = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    ' Advancing by 3 leaves vInt on the last data byte; the
                                    ' increment at the top of the loop then moves on to the next
                                    ' tag.
                                    vInt += 3
                                Case 4
                                    vInt += 1
                                    smask = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 5
                                    vInt += 1
                                    sgateway = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 6
                                    vInt += 1
                                    ' The four bytes are little-endian: 40 42 0F 00 gives
                                    ' &H000F4240, which is 1000000, and Hex shows it as F4240.
                                    ' Scanning stops after this record, so anything behind it is
                                    ' ignored.
                                    vBaud = readBuffer(vInt + 3)
                                    vBaud = vBaud * 256 + readBuffer(vInt + 2)
                                    vBaud = vBaud * 256 + readBuffer(vInt + 1)
                                    vBaud = vBaud * 256 + readBuffer(vInt)
                                    vInt += 3
                                    Exit While
                            End Select

                        End If

                    End While
                Case 2
                    j = readBuffer(14)

                Case 3
                    k = readBuffer(14)
            End Select

            txtIP.Text = sip
            txtMask.Text = smask
            txtGateWay.Text = sgateway
            txtCanBaud.Text = Hex(vBaud)


        End If
    End Sub
    ''' <summary>
    ''' Aborts the endless receive thread before closing the port. If the port never opened, no
    ''' thread was started here and nothing is done.
    ''' </summary>
    Private Sub frmModbusRtu_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If moRS232.IsOpen Then
            RecDataThread.Abort()

            moRS232.Close()

        End If
    End Sub

    ''' <summary>
    ''' mTcp is created here, and the timeout paths in GetIP and the read handlers close its socket.
    ''' </summary>
    Private Sub frmModbusRtu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PanelFirst.Dock = DockStyle.Fill
        mTcp = New TcpClient
        Panel12.Dock = DockStyle.Fill
        Panel7.Dock = DockStyle.Fill
        ConnectDevice(Gloable.gComNum)

    End Sub

    ''' <summary>
    ''' Writes section 1. After the header, byte 13 is zero, followed by four 6-byte records (5,
    ''' kind, four data bytes) for IP, mask, gateway and CAN baud. dataLen tracks the index of the
    ''' last byte written (13, 19, 25, 31, 37), so 38 bytes are sent.
    ''' </summary>
    Private Sub btnSetBase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetBase.Click
        Dim mBuf(200) As Byte
        Dim icnt As Int16
        Dim dataLen As Int16
        Dim ipstr() As String
        Dim canbaud As UInt32
        mBuf(0) = Asc("C")
        mBuf(1) = Asc("O")
        mBuf(2) = Asc("N")
        mBuf(3) = Asc("F")
        mBuf(4) = Asc("I")
        mBuf(5) = Asc("G")
        mBuf(6) = Asc("_")
        mBuf(7) = Asc("S")
        mBuf(8) = Asc("E")
        mBuf(9) = Asc("T")
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(12) = 1
        mBuf(13) = 0
        dataLen = 13

        mBuf(dataLen + 1) = &H5
        mBuf(dataLen + 2) = &H3
        ' Each dotted field goes through Val into a byte. Fewer than four fields, or a value over
        ' 255, raises an exception that this handler does not catch.
        ipstr = txtIP.Text.Split(".")
        For icnt = 0 To 3
            mBuf(dataLen + 3 + icnt) = Val(ipstr(icnt))
        Next
        dataLen += 6
        mBuf(dataLen + 1) = &H5
        mBuf(dataLen + 2) = &H4
        ipstr = txtMask.Text.Split(".")
        For icnt = 0 To 3
            mBuf(dataLen + 3 + icnt) = Val(ipstr(icnt))
        Next
        dataLen += 6
        mBuf(dataLen + 1) = &H5
        mBuf(dataLen + 2) = &H5
        ipstr = txtGateWay.Text.Split(".")
        For icnt = 0 To 3
            mBuf(dataLen + 3 + icnt) = Val(ipstr(icnt))
        Next
        dataLen += 6

        mBuf(dataLen + 1) = &H5
        mBuf(dataLen + 2) = &H6
        canbaud = Val(txtCanBaud.Text)
        For icnt = 0 To 3
            ' Stored little-endian to match the decoder: 1000000 gives 40 42 0F 00, since 1000000
            ' \ 256 = 3906 and 3906 Mod 256 = 66 (&H42). Integer division binds tighter than Mod.
            mBuf(dataLen + 3 + icnt) = canbaud \ (256 ^ icnt) Mod 256
        Next
        dataLen += 6
        SendData(mBuf, 0, dataLen + 1)

    End Sub

    ''' <summary>
    ''' Writes section 2. GetMapValue puts the entry count at 13, then 8 bytes per entry, and
    ''' returns the bytes written including the count byte. Two entries give len 17 and a 30-byte
    ''' frame; the 32-entry cap keeps the largest frame at 270 bytes, inside mBuf's 405.
    ''' </summary>
    Private Sub btnSetRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetRec.Click
        Dim mBuf(404) As Byte
        mBuf(0) = Asc("C")
        mBuf(1) = Asc("O")
        mBuf(2) = Asc("N")
        mBuf(3) = Asc("F")
        mBuf(4) = Asc("I")
        mBuf(5) = Asc("G")
        mBuf(6) = Asc("_")
        mBuf(7) = Asc("S")
        mBuf(8) = Asc("E")
        mBuf(9) = Asc("T")
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(12) = 2
        Dim len As Integer = GetMapValue(txtRecMap.Text, mBuf, 13)
        ' A result of 0 marks any parse failure, including more than 32 lines, and then nothing is
        ' sent.
        If len = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub

        End If
        SendData(mBuf, 0, 13 + len)
    End Sub
    ''' <summary>
    ''' Builds the same frame as btnSetRec, but for section 3, with the payload made by GetMapValue2
    ''' from the same txtRecMap box.
    ''' </summary>
    Private Sub btnSetSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSend.Click
        Dim mBuf(404) As Byte
        mBuf(0) = Asc("C")
        mBuf(1) = Asc("O")
        mBuf(2) = Asc("N")
        mBuf(3) = Asc("F")
        mBuf(4) = Asc("I")
        mBuf(5) = Asc("G")
        mBuf(6) = Asc("_")
        mBuf(7) = Asc("S")
        mBuf(8) = Asc("E")
        mBuf(9) = Asc("T")
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(12) = 3
        Dim len As Integer = GetMapValue2(txtRecMap.Text, mBuf, 13)
        If len = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub

        End If
        SendData(mBuf, 0, 13 + len)
    End Sub
    ''' <summary>
    ''' Asks for section 2. On CONFIG_ACK it takes the entry count from byte 14 and 8-byte entries
    ''' from 15, which MapValueToStr writes into txtRecMap. The section 1 branch decodes as GetIP
    ''' does but sets no text boxes.
    ''' </summary>
    Private Sub btnReadRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadRec.Click
        Dim mBuf(100) As Byte
        Dim icnt As Int16
        Dim start As Date
        Dim mSpan As TimeSpan
        mBuf(0) = Asc("C")
        mBuf(1) = Asc("O")
        mBuf(2) = Asc("N")
        mBuf(3) = Asc("F")
        mBuf(4) = Asc("I")
        mBuf(5) = Asc("G")
        mBuf(6) = Asc("_")
        mBuf(7) = Asc("G")
        mBuf(8) = Asc("E")
        mBuf(9) = Asc("T")
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(12) = 2

        SendData(mBuf, 0, 13)
        ' Cleared after sending, so an earlier acknowledgement does not end this wait.
        RecOK = False
        start = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            mSpan = Now - start
            If RecOK = True Then
                Exit Do

            End If
            If mSpan.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Do
            End If
        Loop
        Dim tempStr As String
        tempStr = ""
        For icnt = 0 To 9
            tempStr &= Chr(readBuffer(icnt))
        Next icnt
        Dim vInt, code As Integer
        Dim sip, smask, sgateway As String
        Dim vBaud As Long
        vInt = 0

        sip = ""
        smask = ""
        sgateway = ""
        vBaud = 0
        If tempStr = "CONFIG_ACK" Then
            Dim j, k As Integer
            Select Case readBuffer(12)
                Case 1

                    vInt = 13

                    While vInt + 6 < readBuffer.Length
                        vInt += 1
                        code = readBuffer(vInt)
                        If code = 5 Then
                            vInt += 1
                            Select Case readBuffer(vInt)
                                Case 3
                                    vInt += 1
                                    sip = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 4
                                    vInt += 1
                                    smask = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 5
                                    vInt += 1
                                    sgateway = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 6
                                    vInt += 1
                                    vBaud = readBuffer(vInt + 3)
                                    vBaud = vBaud * 256 + readBuffer(vInt + 2)
                                    vBaud = vBaud * 256 + readBuffer(vInt + 1)
                                    vBaud = vBaud * 256 + readBuffer(vInt)
                                    vInt += 3
                                    Exit While
                            End Select

                        End If

                    End While
                Case 2
                    j = readBuffer(14)
                    txtRecMap.Text = MapValueToStr(j, readBuffer, 15)
                Case 3
                    k = readBuffer(14)

            End Select


        End If
    End Sub
    ''' <summary>
    ''' Renders mLen entries of 8 bytes each from start, one per line, joined by CRLF with no
    ''' trailing break. The little-endian id prints as hex, leaving out the leading 00 bytes of its
    ''' top three; the low byte always shows. The address prints as two hex digits, as GetMapValue
    ''' reads it, and the other three bytes in decimal through Str, which puts a space before each
    ''' number. For example, 81 01 00 00 01 02 1F 03 prints "0181, 1, 2,1F, 3".
    ''' </summary>
    Public Function MapValueToStr(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Int16) As String
        Dim strTemp, strTmp As String
        Dim icnt, i As Integer
        strTemp = ""
        strTmp = ""
        icnt = start

        ' Clamps the count to the whole entries left after start, so a count byte larger than the
        ' data cannot read past rbuf. For a 100-byte buffer with start 15, that is 85 \ 8 = 10
        ' entries. A count of 0 or less returns an empty string.
        Dim maxEntries As Integer = Math.Max((rbuf.Length - start) \ 8, 0)
        If mLen > maxEntries Then
            mLen = maxEntries
        End If

        For i = 0 To mLen - 1
            strTmp = myHex(rbuf(icnt + 3))
            ' Once a higher id byte is nonzero, every lower one prints even when it is 00, so
            ' bytes 05 00 01 00 give 010005.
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
            strTemp &= myHex(rbuf(icnt)) & ","
            ' The id reads offsets 0 to 3 without moving icnt; offsets 4 to 7 are then read in
            ' turn, and the step at the end of the loop lands on the next entry.
            icnt += 4
            strTemp &= Str(rbuf(icnt)) & ","
            icnt += 1
            strTemp &= Str(rbuf(icnt)) & ","
            icnt += 1
            strTemp &= myHex(rbuf(icnt)) & ","
            icnt += 1
            strTemp &= Str(rbuf(icnt))
            If i < mLen - 1 Then
                strTemp &= vbCrLf
            End If

            icnt += 1
        Next
        Return strTemp
    End Function
    ''' <summary>
    ''' Asks for section 3 and renders the reply through MapValueToStr2, with the count at 14 and
    ''' entries from 15; otherwise it matches btnReadRec.
    ''' </summary>
    Private Sub btnReadSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadSend.Click
        Dim mBuf(100) As Byte
        Dim icnt As Int16
        Dim start As Date
        Dim mSpan As TimeSpan
        mBuf(0) = Asc("C")
        mBuf(1) = Asc("O")
        mBuf(2) = Asc("N")
        mBuf(3) = Asc("F")
        mBuf(4) = Asc("I")
        mBuf(5) = Asc("G")
        mBuf(6) = Asc("_")
        mBuf(7) = Asc("G")
        mBuf(8) = Asc("E")
        mBuf(9) = Asc("T")
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(12) = 3

        SendData(mBuf, 0, 13)
        ' Cleared after sending, so an earlier acknowledgement does not end this wait.
        RecOK = False
        start = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            mSpan = Now - start
            If RecOK = True Then
                Exit Do

            End If
            If mSpan.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Do
            End If
        Loop
        Dim tempStr As String
        tempStr = ""
        For icnt = 0 To 9
            tempStr &= Chr(readBuffer(icnt))
        Next icnt
        Dim vInt, code As Integer
        Dim sip, smask, sgateway As String
        Dim vBaud As Long
        vInt = 0

        sip = ""
        smask = ""
        sgateway = ""
        vBaud = 0
        If tempStr = "CONFIG_ACK" Then
            Dim j, k As Integer
            Select Case readBuffer(12)
                Case 1

                    vInt = 13

                    While vInt + 6 < readBuffer.Length
                        vInt += 1
                        code = readBuffer(vInt)
                        If code = 5 Then
                            vInt += 1
                            Select Case readBuffer(vInt)
                                Case 3
                                    vInt += 1
                                    sip = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 4
                                    vInt += 1
                                    smask = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 5
                                    vInt += 1
                                    sgateway = Str(readBuffer(vInt)) + "." + Str(readBuffer(vInt + 1)) + "." + Str(readBuffer(vInt + 2)) + "." + Str(readBuffer(vInt + 3))
                                    vInt += 3
                                Case 6
                                    vInt += 1
                                    vBaud = readBuffer(vInt + 3)
                                    vBaud = vBaud * 256 + readBuffer(vInt + 2)
                                    vBaud = vBaud * 256 + readBuffer(vInt + 1)
                                    vBaud = vBaud * 256 + readBuffer(vInt)
                                    vInt += 3
                                    Exit While
                            End Select

                        End If

                    End While
                Case 2
                    j = readBuffer(14)

                Case 3
                    k = readBuffer(14)
                    txtRecMap.Text = MapValueToStr2(k, readBuffer, 15)
            End Select


        End If
    End Sub

    ''' <summary>
    ''' The chosen path is kept in labFileName, which downMap reads.
    ''' </summary>
    Private Sub btnOpen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen1.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            labFileName.Text = OpenFileDialog1.FileName
            downMap()

        End If

    End Sub
    ''' <summary>
    ''' Parses the file into mBin and writes the normalized text back into txtRecMap. Nothing is
    ''' sent here; btnSetRec parses the box again when sending. A file with a bad line leaves
    ''' txtRecMap unchanged.
    ''' </summary>
    Public Sub downMap()
        Dim strTmp As String
        Dim mLen As Integer
        ' 1001 bytes cover the largest accepted table: 1 + 32 × 8 = 257 bytes.
        Dim mBin(1000) As Byte
        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub

        End If
        If System.IO.File.Exists(labFileName.Text) = False Then
            MsgBox("文件不存在")
            Exit Sub

        End If
        strTmp = ReadFile(labFileName.Text)
        mLen = GetMapValue(strTmp, mBin)
        If mLen = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub

        End If
        txtRecMap.Text = MapValueToStr(mBin(0), mBin, 1)


    End Sub




    ''' <summary>
    ''' Reads the whole file as text, with StreamReader's default encoding detection. Exceptions,
    ''' such as the file vanishing after downMap's existence check, pass to the caller.
    ''' </summary>
    Public Function ReadFile(ByVal mfile As String) As String
        Dim source As StreamReader
        Dim content As String
        source = New StreamReader(mfile)

        content = source.ReadToEnd()
        source.Close()

        Return content
    End Function
    ''' <summary>
    ''' Turns lines of five comma fields into a count byte at start followed by 8 bytes per line.
    ''' For example, "181,1,2,1F,3" yields 01, then 81 01 00 00 01 02 1F 03. Output of MapValueToStr
    ''' parses back, because Val skips the spaces that Str added.
    ''' </summary>
    Public Function GetMapValue(ByVal strTemp As String, ByRef mBuf() As Byte, Optional ByVal start As Int16 = 0)
        Dim tmp As String
        Dim mLen As Integer
        Dim secLine() As String
        Dim srcLine() As String
        Dim icnt As Integer
        Dim srcport As UInt32
        Dim sstr() As String
        Dim i As Int16 = start


        ' Line breaks at the end are dropped first, so a trailing newline leaves no empty line. An
        ' empty line elsewhere throws in the CR check below, and the whole parse then returns 0.
        secLine = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        icnt = 0

        mLen = secLine.Length

        If secLine.Length > 32 Then
            Return 0

        End If
        ' The count byte is written before any line is checked, so it stays in mBuf even when the
        ' parse later returns 0.
        mBuf(i) = CByte(secLine.Length)
        Try
            For icnt = 0 To secLine.Length - 1

                ' Whole empty text reaches this point as a single empty line, so it also returns
                ' 0.
                If secLine(icnt).Substring(secLine(icnt).Length - 1) = vbCr Then
                    secLine(icnt) = secLine(icnt).Substring(0, secLine(icnt).Length - 1)

                End If
            Next

            i += 1

            For icnt = 0 To mLen - 1


                ' The length test still admits the shortest five-field form, "1,1,1,1,1", which
                ' has 9 characters.
                If secLine(icnt).Length >= 8 Then
                    sstr = secLine(icnt).Split(",")

                    If sstr.Length = 5 Then
                        ' The id is hex up to 32 bits and is stored low byte first. Text that is
                        ' not hex, or is over FFFFFFFF, throws and returns 0.
                        srcport = Convert.ToUInt32(sstr(0), 16)
                        mBuf(i) = srcport Mod 256
                        i += 1
                        srcport = srcport \ 256
                        mBuf(i) = srcport Mod 256
                        i += 1
                        srcport = srcport \ 256
                        mBuf(i) = srcport Mod 256
                        i += 1
                        srcport = srcport \ 256
                        mBuf(i) = srcport Mod 256
                        i += 1

                        ' Decimal fields keep only their low byte, so 300 stores 44 (300 Mod 256).
                        ' A negative value fails the UInt32 conversion and returns 0.
                        srcport = Val(sstr(1))
                        mBuf(i) = srcport Mod 256
                        i += 1

                        srcport = Val(sstr(2))
                        mBuf(i) = srcport Mod 256
                        i += 1

                        ' Field 3 accepts hex up to FFFF, but only its low byte is stored, so 1F3
                        ' stores &HF3.
                        srcport = Convert.ToUInt16(sstr(3), 16)
                        mBuf(i) = srcport Mod 256
                        i += 1

                        srcport = Val(sstr(4))
                        mBuf(i) = srcport Mod 256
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

        ' The result is the count byte plus 8 per line: 2 lines return 17.
        Return i - start

    End Function
    ''' <summary>
    ''' Formats a byte as two upper-case hex digits; for example, 10 gives "0A". MapValueToStr
    ''' relies on this when it compares against "00".
    ''' </summary>
    Public Function myHex(ByVal v As Byte) As String
        myHex = Hex(v)
        If myHex.Length = 1 Then
            myHex = "0" + myHex
        End If

    End Function

    ''' <summary>
    ''' Follows the same flow as btnOpen1, but through downMap2.
    ''' </summary>
    Private Sub btnOpen2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen2.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            labFileName.Text = OpenFileDialog1.FileName
            downMap2()

        End If
    End Sub
    ''' <summary>
    ''' Mirrors downMap using GetMapValue2 and MapValueToStr2, with the count at mBin(0) and the
    ''' data from 1. A parse failure leaves txtRecMap unchanged.
    ''' </summary>
    Public Sub downMap2()
        Dim strTmp As String
        Dim mLen As Integer
        Dim mBin(1000) As Byte
        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub

        End If
        If System.IO.File.Exists(labFileName.Text) = False Then
            MsgBox("文件不存在")
            Exit Sub

        End If
        strTmp = ReadFile(labFileName.Text)
        mLen = GetMapValue2(strTmp, mBin)
        If mLen = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub

        End If
        txtRecMap.Text = MapValueToStr2(mBin(0), mBin, 1)


    End Sub
End Class
