' Sends a binary image from a file to a device over moRS232 along two separate paths. downStm32App
' sends frames beginning &H1A with step codes 1 to 4 and waits after each for a reply that echoes
' the step. The other path runs through buttons in order: btnOpenCom_Click opens the port and
' syncs, btnOpenHex_Click pads the image into Binfile, and btnWriteHEX_Click sends it page by page
' through SendBinData. Every wait resets inBufIndex, writes, and then polls while
' Application.DoEvents runs, so inBuf and inBufIndex must be filled from outside these methods.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text.Encoding
Imports System.Threading

Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

#Region "Down App"

    ''' <summary>
    ''' Returns True only when all four steps get their expected reply. Every timeout or unexpected
    ''' header shows a message and leaves through Exit Function, which returns the default False.
    ''' Each wait sleeps 1 ms per pass and counts passes in RecWaitTimer, so its limit is roughly in
    ''' milliseconds.
    ''' </summary>
    Public Function downStm32App() As Boolean

        ' Holds 40961 bytes, and the image must fit here because the whole file is read in one
        ' call.
        Dim b(40960) As Byte
        ''选择加载文件
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""

        Dim i, k, j As Integer
        Dim c As Long
        Dim Islast As Byte
        Dim m_binaryFile As System.IO.FileStream
        Dim m_File As String
        Dim m_binaryLen As Integer
        Dim j1 As Short
        Dim txBuf() As Byte
        '判断要加载的文件是否有效
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            m_File = OpenFileDialog1.FileName
            m_binaryFile = File.OpenRead(m_File)
            Try
                m_binaryLen = CInt(m_binaryFile.Length)
                m_binaryFile.Read(b, 0, m_binaryLen)
            Catch ex As ArgumentException
                ' A file larger than b does not fit.
                Return False
            Finally
                m_binaryFile.Close()
            End Try
        Else
            Return False
        End If
        ReDim txBuf(7)

        txBuf(0) = &H1A
        txBuf(1) = &H1
        c = m_binaryLen
        txBuf(2) = 0
        txBuf(3) = 0
        txBuf(4) = 0
        txBuf(5) = 0
        txBuf(6) = 0
        txBuf(7) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(txBuf)
        RecWaitTimer = 0
        ' Waits for a 13-byte reply to the first frame. This wait's limit comes from
        ' READ_BUFFER_SIZE rather than a fixed count.
        For i = 1 To 2000
            Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= READ_BUFFER_SIZE Then
                MsgBox("down Device app over time1!")
                Exit Function
            Else
                If inBufIndex >= 13 Then
                    If (inBuf(0) = &H1A) And (inBuf(1) = &H1) Then
                        ' Reply bytes 2 to 12 become mdeviceSn, 11 characters.
                        mdeviceSn = ""
                        For j = 0 To 10
                            mdeviceSn = mdeviceSn + Chr(inBuf(2 + j))
                        Next
                        MsgBox(mdeviceSn)
                        Exit For
                    Else
                        MsgBox("down Device app back Fault1!")
                        Exit Function
                    End If
                End If
            End If
        Next
        txBuf(0) = &H1A
        txBuf(1) = &H2
        c = m_binaryLen
        ' The image length goes into bytes 2 to 5, lowest byte first. For example, 5000 bytes
        ' (&H1388) is sent as 88 13 00 00.
        txBuf(2) = c Mod 256
        c = c \ 256
        txBuf(3) = c Mod 256
        c = c \ 256
        txBuf(4) = c Mod 256
        c = c \ 256
        txBuf(5) = c Mod 256
        txBuf(6) = 0
        txBuf(7) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(txBuf)
        RecWaitTimer = 0


        For i = 1 To 6000
            Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 5000 Then
                MsgBox("down Device app over time1!")
                Exit Function
            Else
                If inBufIndex >= 8 Then
                    If (inBuf(0) = &H1A) And (inBuf(1) = &H2) Then
                        Exit For
                    Else
                        MsgBox("down Device app back Fault1!")
                        Exit Function
                    End If
                End If
            End If
        Next
        ' Sends 69-byte frames: &H1A &H03, the data count in byte 2, then up to 64 data bytes. A
        ' block is full while more than 64 bytes remain past its start; otherwise it carries the
        ' remainder and is marked last. For example, 130 bytes go as 64, 64 and 2, and 128 bytes
        ' go as 64 and 64, with the second marked last.
        Islast = 0
        k = 64
        ReDim txBuf(k + 4)
        For i = 0 To m_binaryLen \ k
            txBuf(0) = &H1A
            txBuf(1) = &H3
            If ((m_binaryLen - k) > (i * k)) Then
                txBuf(2) = k
            Else
                txBuf(2) = m_binaryLen - (i * k)
                Islast = 1
            End If
            For j1 = 0 To txBuf(2) - 1
                txBuf(3 + j1) = b(j1 + i * k)
            Next
            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(txBuf)
            RecWaitTimer = 0
            For j = 1 To 1000
                Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer = RecWaitTimer + 1
                If RecWaitTimer >= 500 Then
                    MsgBox("down Device app over time 2-" + i.ToString)
                    Exit Function
                Else
                    If inBufIndex >= (k + 5) Then
                        If (inBuf(0) = &H1A) And (inBuf(1) = &H3) Then
                            Exit For
                        Else
                            MsgBox("down Device app back Fault 2-" + i.ToString)
                            Exit Function
                        End If
                    End If
                End If
            Next
            Thread.Sleep(100)
            Application.DoEvents()
            ' The last block leaves before the progress update, which also keeps an image under 64
            ' bytes from dividing by m_binaryLen \ 64 = 0. For 130 bytes the bar reads 0, then 50,
            ' then 100 at the end.
            If Islast = 1 Then
                Exit For
            End If
            ProgressBar1.Value = i * 100 / (m_binaryLen \ k)
            labProcess.Text = ProgressBar1.Value.ToString + "%"
        Next

        Thread.Sleep(1000)
        Application.DoEvents()

        '下载完成	
        ReDim txBuf(7)
        ' The closing frame repeats the length in the same byte order as step 2, and success needs
        ' an 8-byte reply echoing &H1A &H04.
        txBuf(0) = &H1A
        txBuf(1) = &H4
        c = m_binaryLen
        txBuf(2) = c Mod 256
        c = c \ 256
        txBuf(3) = c Mod 256
        c = c \ 256
        txBuf(4) = c Mod 256
        c = c \ 256
        txBuf(5) = c Mod 256
        txBuf(6) = 0
        txBuf(7) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(txBuf)
        RecWaitTimer = 0
        For i = 1 To 1000
            Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("down Device app overtime 3!")
                Exit Function
            Else
                If inBufIndex >= 8 Then
                    If (inBuf(0) = &H1A) And (inBuf(1) = &H4) Then
                        Exit For
                    Else
                        MsgBox("down Device app back Fault 3!")
                        Exit Function
                    End If
                End If
            End If

        Next
        ProgressBar1.Value = 100
        labProcess.Text = "100%"
        Return True
    End Function
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' The Boolean result is not used, so failures show only through the messages that
        ' downStm32App raises.
        OpenCOM(gComNum)
        ProgressBar1.Value = 0
        PanelDownPro.Visible = True

        downStm32App()
    End Sub

    ''' <summary>
    ''' Sets 57600 baud, 8 data bits, even parity and one stop bit on port gComNum, and starts
    ''' RecData_Thread only if the port reports open. Any exception shows a message and stops before
    ''' anything is sent.
    ''' </summary>
    Private Sub btnOpenCom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenCom.Click
        Dim buf() As Byte
        Try
            With moRS232
                .Port = gComNum
                .BaudRate = 57600
                .DataBit = 8
                .StopBit = Rs232.DataStopBit.StopBit_1
                .Parity = Rs232.DataParity.Parity_Even
                .Timeout = 100
            End With

            moRS232.Open()

            moRS232.Dtr = False
            moRS232.Rts = False

            If moRS232.IsOpen Then
                RecDataThread = New Thread(AddressOf RecData_Thread)
                RecDataThread.Start()
            End If
        Catch ex As Exception
            MsgBox("打开 COM" + gComNum.ToString + "口失败")
            Exit Sub
        End Try

        ' Sends the single byte &H7F and expects a one-byte reply of &H79. The label turns yellow
        ' first and reads Connect ok only on that reply.
        ReDim buf(0)
        Labstate.BackColor = Color.Yellow
        buf(0) = &H7F
        If SendBinData(buf, 1, 1) = 1 Then
            Labstate.Text = "Connect ok"
        End If
    End Sub
    ''' <summary>
    ''' Copies the first TXLEN bytes into Sendbuff and writes them. With RXLEN 0 it returns 0 right
    ''' after the write. Otherwise it polls up to 500 passes of 1 ms for RXLEN bytes and copies them
    ''' into Recvbuff. It returns 1 if the last byte is &amp;H79, or 0 and shows the first sent byte
    ''' in labWriteHex. A timeout shows a message and returns the default 0.
    ''' </summary>
    Private Function SendBinData(ByRef TXBUFFER() As Byte, ByVal TXLEN As Long, ByVal RXLEN As Integer) As Integer
        Dim count As Long
        ReDim Sendbuff(TXLEN - 1)
        For count = 0 To TXLEN - 1
            Sendbuff(count) = TXBUFFER(count)
        Next
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(Sendbuff)
        If RXLEN > 0 Then
            RecWaitTimer = 0
            For count = 1 To 1000
                Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer = RecWaitTimer + 1
                If RecWaitTimer >= 500 Then
                    MsgBox("back overtime !")
                    Exit Function
                Else
                    If inBufIndex >= RXLEN Then
                        For c As Long = 0 To RXLEN - 1
                            Recvbuff(c) = inBuf(c)
                        Next
                        If (Recvbuff(RXLEN - 1) = &H79) Then
                            Return 1
                        Else
                            labWriteHex.Text = Sendbuff(0).ToString
                            Return 0
                        End If
                    End If
                End If
            Next
        End If

    End Function
    ''' <summary>
    ''' XOR of the first TXLEN bytes, starting from 0. For example, 08 00 03 00 gives &amp;H0B.
    ''' </summary>
    Private Function XorChecksum(ByRef TXBUFFER() As Byte, ByVal TXLEN As Long) As Byte
        Dim sum As Byte
        Dim count As Long
        For count = 0 To TXLEN - 1
            sum = sum Xor TXBUFFER(count)
        Next
        Return sum
    End Function
    Private Sub cmdOpen_Click()

    End Sub
    ''' <summary>
    ''' Loads the chosen file into bin, with Slen as the number of bytes actually read. It then
    ''' builds Binfile, padded with &amp;HFF to whole 256-byte pages. btnWriteHEX_Click reads
    ''' Binfile and LastPage, so this must run first.
    ''' </summary>
    Private Sub btnOpenHex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenHex.Click
        ''选择加载文件
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        '判断要加载的文件是否有效
        If (OpenFileDialog1.ShowDialog() = DialogResult.OK) Then
            Dim m_File As String = OpenFileDialog1.FileName
            Dim bReader As FileStream = File.OpenRead(m_File)
            Slen = bReader.Length
            ReDim bin(Slen - 1)
            Slen = bReader.Read(bin, 0, Slen)
            bReader.Close()
        End If
        Dim i As Long
        ' Long assignment rounds to the nearest whole number. For example, 1000 bytes gives
        ' LastPage 4 and BINLEN 1279, so the image is padded with &HFF to 1280 bytes, which is
        ' LastPage+1 full pages of 256. Any remainder under 128 rounds down, and the extra page
        ' still covers it.
        LastPage = Slen / 256
        BINLEN = (LastPage + 1) * 256 - 1
        Progresswrite.Maximum = BINLEN
        Progresswrite.Minimum = 0
        Progresswrite.Value = 0
        ReDim Binfile(BINLEN + 1)
        For i = 0 To BINLEN
            If i < Slen Then
                Binfile(i) = bin(i)
            Else
                Binfile(i) = &HFF
            End If
        Next

    End Sub
    Private Sub btnWriteHEX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteHEX.Click
        Dim j, X As Long
        Dim buf(2) As Byte
        Dim Start, endt As Long
        Dim checksum As Byte
        ' Each command here is a byte followed by its bitwise complement, such as &H43 with &HBC.
        ' The reply to this first one is not checked.
        buf(0) = &H43
        buf(1) = &HBC
        SendBinData(buf, 2, 1)

        ' Only this second step is checked. A missing or wrong reply turns the label red and stops
        ' before any page is written.
        buf(0) = &HFF
        buf(1) = &H0
        If SendBinData(buf, 2, 1) <> 1 Then
            Labstate.BackColor = Color.Red
            Exit Sub
        End If
        Labstate.Text = "Earse flash ok"
        Start = Environment.TickCount
        Labstate.Text = "Writing"
        ' Writes LastPage+1 pages of 256 bytes each. For each page it sends the command pair, then
        ' the address and its checksum, and then the data. One byte is sent per call with no reply
        ' expected, except after the final checksum byte.
        For X = 0 To LastPage
            ReDim buf(2)
            buf(0) = &H31
            buf(1) = &HCE
            SendBinData(buf, 2, 1)
            ReDim buf(5)
            ' Address bytes go high byte first. The page index sits in the second and third bytes
            ' and the last byte is 0, so page X starts X*256 bytes on. For example, X=3 gives 08 00
            ' 03 00 and X=259 gives 08 01 03 00, followed by the XOR checksum of those four bytes.
            buf(0) = &H8
            buf(1) = X \ 256
            buf(2) = X Mod 256
            buf(3) = 0
            buf(4) = XorChecksum(buf, 4)
            SendBinData(buf, 5, 1)
            ReDim buf(0)
            buf(0) = &HFF
            SendBinData(buf, 1, 0)
            ' Starting at &HFF makes the checksum also cover the &HFF byte sent just before the
            ' data.
            checksum = &HFF
            For j = 0 To 255
                buf(0) = Binfile(X * 256 + j)
                SendBinData(buf, 1, 0)
                checksum = checksum Xor buf(0)
            Next
            buf(0) = checksum
            ' 1 only when the page checksum is answered in time with &H79.
            If (SendBinData(buf, 1, 1) <> 1) Then
                MsgBox("Write flash error")
                Labstate.BackColor = Color.Red
                Exit Sub
            End If
            Progresswrite.Value = 256 * X
        Next
        ' When CheckJUMP is ticked, a further command pair is followed by the bytes 08 00 00 00
        ' and their precomputed XOR, 8. Neither reply is checked.
        If CheckJUMP.Checked Then
            ReDim buf(1)
            buf(0) = &H21
            buf(1) = &HDE
            SendBinData(buf, 2, 1)
            ReDim buf(4)
            buf(0) = 8
            buf(1) = 0
            buf(2) = 0
            buf(3) = 0
            buf(4) = 8
            SendBinData(buf, 5, 1)
        End If
        Progresswrite.Value = Progresswrite.Maximum
        endt = Environment.TickCount
        ' The time is the TickCount difference in milliseconds, measured from just after the
        ' second step's reply.
        Labstate.Text = "Total time: " & (endt - Start) & " mS"
        Labstate.BackColor = Color.Green

    End Sub

    ''' <summary>
    ''' Sends a command pair and sets the label whatever the reply, since the SendBinData result is
    ''' not checked.
    ''' </summary>
    Private Sub btnUnReadProtect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnReadProtect.Click
        Dim buf(1) As Byte
        buf(0) = &H92
        buf(1) = &H6D
        SendBinData(buf, 2, 1)
        Labstate.Text = "un read ok"
    End Sub

    ''' <summary>
    ''' As in btnUnReadProtect_Click, the label text is set without checking the reply.
    ''' </summary>
    Private Sub btnSetReadProtect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetReadProtect.Click
        Dim buf(1) As Byte
        buf(0) = &H82
        buf(1) = &H7D
        SendBinData(buf, 2, 1)
        Labstate.Text = "set read ok"
    End Sub



#End Region

#Region "定义结构体"

    ''' <summary>
    ''' Both arrays start as Nothing in a new CONF value and must be allocated before use.
    ''' </summary>
    Public Structure CONF
        Public IP() As Byte
        Public Mask() As Byte
    End Structure

#End Region

End Class
