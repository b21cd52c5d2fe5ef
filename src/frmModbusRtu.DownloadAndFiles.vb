' Keeps the form's configuration data in three list views, writes it to or reads it from an
' INI-style .cfg file, and sends it to the device. The editor controls write their values into the
' selected rows of the transmit, receive and communication lists. btnDownLoad_Click sends three
' CONFIG_SET packets in a fixed order: receive rows (command 2), then transmit rows (command 3),
' then the serial and CAN settings (command 1). Each packet is built in a byte buffer and passed
' to SendData. Before each packet RecOK and inBufIndex are cleared, and Wait then polls doRead
' until RecOK is True or two seconds pass; a timeout aborts the remaining packets. A timer sends
' CONFIG_GET while the TCP client is connected, and two handlers open the application download
' panel and run downApp.
Option Strict Off
Option Explicit On

Imports System
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.IO

Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the combo's SelectedIndex into column 3 of every selected transmit row. Option Strict
    ''' Off turns the Integer into text, so with no selection the cell gets "-1". A row is painted
    ''' UpdateColor only when its stored text actually changed, which the comparison after the
    ''' assignment detects.
    ''' </summary>
    Private Sub cmbSendType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSendType.SelectedIndexChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewSend.SelectedItems
            lastText = lf.SubItems(3).Text
            lf.SubItems(3).Text = cmbSendType.SelectedIndex
            If lastText <> lf.SubItems(3).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same pattern: the address text goes into column 4 of each selected transmit row. TextChanged
    ''' also fires when code sets the box, so writing a row's own value back leaves its color
    ''' unchanged.
    ''' </summary>
    Private Sub txtSendAddr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSendAddr.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewSend.SelectedItems
            lastText = lf.SubItems(4).Text
            lf.SubItems(4).Text = txtSendAddr.Text
            If lastText <> lf.SubItems(4).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The length text goes into column 5 of each selected transmit row, stored as typed without
    ''' any check.
    ''' </summary>
    Private Sub txtSendLen_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSendLen.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewSend.SelectedItems
            lastText = lf.SubItems(5).Text
            lf.SubItems(5).Text = txtSendLen.Text
            If lastText <> lf.SubItems(5).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The trace index goes into column 6; as with cmbSendType, having no selection stores -1.
    ''' </summary>
    Private Sub cmbSendTrace_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSendTrace.SelectedIndexChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewSend.SelectedItems
            lastText = lf.SubItems(6).Text
            lf.SubItems(6).Text = cmbSendTrace.SelectedIndex
            If lastText <> lf.SubItems(6).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The timer text goes into column 7, the last cell that listSendToStr emits.
    ''' </summary>
    Private Sub txtSendTimer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSendTimer.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewSend.SelectedItems
            lastText = lf.SubItems(7).Text
            lf.SubItems(7).Text = txtSendTimer.Text
            If lastText <> lf.SubItems(7).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The receive-side handlers follow the same pattern on ListViewRec; here the ID text goes into
    ''' column 1.
    ''' </summary>
    Private Sub txtRecID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRecID.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewRec.SelectedItems
            lastText = lf.SubItems(1).Text
            lf.SubItems(1).Text = txtRecID.Text
            If lastText <> lf.SubItems(1).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The format index goes into column 2 of each selected receive row.
    ''' </summary>
    Private Sub cmbRecFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbRecFormat.SelectedIndexChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewRec.SelectedItems
            lastText = lf.SubItems(2).Text
            lf.SubItems(2).Text = cmbRecFormat.SelectedIndex
            If lastText <> lf.SubItems(2).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The type index goes into column 3 of each selected receive row.
    ''' </summary>
    Private Sub cmbRecType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbRecType.SelectedIndexChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewRec.SelectedItems
            lastText = lf.SubItems(3).Text
            lf.SubItems(3).Text = cmbRecType.SelectedIndex
            If lastText <> lf.SubItems(3).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The address text goes into column 4 of each selected receive row.
    ''' </summary>
    Private Sub txtRecAddr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRecAddr.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewRec.SelectedItems
            lastText = lf.SubItems(4).Text
            lf.SubItems(4).Text = txtRecAddr.Text
            If lastText <> lf.SubItems(4).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The length text goes into column 5, the last cell that listRecToStr emits.
    ''' </summary>
    Private Sub txtRecLen_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRecLen.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewRec.SelectedItems
            lastText = lf.SubItems(5).Text
            lf.SubItems(5).Text = txtRecLen.Text
            If lastText <> lf.SubItems(5).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the box text into value column 1 of each selected communication row, where
    ''' DownLoadCom and btnSaveAs_Click read it.
    ''' </summary>
    Private Sub txtComEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtComEdit.TextChanged
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lastText As String
        For Each lf In ListViewComm.SelectedItems
            lastText = lf.SubItems(1).Text
            lf.SubItems(1).Text = txtComEdit.Text
            If lastText <> lf.SubItems(1).Text Then
                lf.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Polls about every 20 ms, pumping UI messages with DoEvents and calling doRead. It returns
    ''' True once RecOK is True, or shows V and returns False after more than 2000 ms. RecOK is
    ''' tested before the timeout, so a reply seen on the last poll still counts. Callers must clear
    ''' RecOK before sending, or a stale True returns at once.
    ''' </summary>
    Public Function Wait(ByVal V As String) As Boolean
        Dim start As DateTime = Now
        Dim wt As TimeSpan

        Do
            System.Threading.Thread.Sleep(20)
            System.Windows.Forms.Application.DoEvents()
            doRead()
            wt = Now - start

            If RecOK Then
                Exit Do
            End If

            If wt.TotalMilliseconds > 2000 Then
                MsgBox(V)
                Return False
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends the packets in a fixed order and stops at the first one that gets no reply within
    ''' Wait's two seconds. The receive and transmit packets are skipped when their list is empty,
    ''' but the communication packet always goes out. The sleeps run on the UI thread, so the form
    ''' stops responding for up to 6000 ms of fixed pauses (500 + 2000 + 1000 + 2000 + 500).
    ''' </summary>
    Private Sub btnDownLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownLoad.Click
        If Me.ListViewRec.Items.Count > 0 Then
            ' RecOK is cleared so that Wait needs a fresh reply, and inBufIndex restarts at 0
            ' before each packet.
            RecOK = False
            inBufIndex = 0
            DownLoadRec()
            Thread.Sleep(500)
            If Not Me.Wait("Download Data Fault..2") Then
                Exit Sub
            End If
        End If
        Thread.Sleep(2000)

        If Me.ListViewSend.Items.Count > 0 Then
            RecOK = False
            inBufIndex = 0
            DownLoadSend()

            Thread.Sleep(1000)
            If Not Me.Wait("Download Data Fault..3") Then
                Exit Sub
            End If
        End If
        RecOK = False
        inBufIndex = 0
        Thread.Sleep(2000)
        DownLoadCom()

        Thread.Sleep(500)
        If Not Me.Wait("Download Data Fault..1") Then
            Exit Sub
        End If

        MsgBox("Download data Success!")
    End Sub

    ''' <summary>
    ''' Builds a 38-byte packet: the ten ASCII bytes CONFIG_SET, then 0x00, 0x00, command byte 0x01
    ''' and a zero at byte 13, followed by four 6-byte records. Each record holds a 5, a field code
    ''' (3 serial baud, 4 serial format, 5 node ID, 6 CAN baud) and a four-byte little-endian value.
    ''' The values come from ListViewComm rows 0 to 5 through Val, so text that is not numeric
    ''' yields 0.
    ''' </summary>
    Public Sub DownLoadCom()
        Dim SendBuffer(200) As Byte
        Dim serialFormat As Byte
        SendBuffer(0) = Asc("C")
        SendBuffer(1) = Asc("O")
        SendBuffer(2) = Asc("N")
        SendBuffer(3) = Asc("F")
        SendBuffer(4) = Asc("I")
        SendBuffer(5) = Asc("G")
        SendBuffer(6) = Asc("_")
        SendBuffer(7) = Asc("S")
        SendBuffer(8) = Asc("E")
        SendBuffer(9) = Asc("T")
        SendBuffer(10) = &H0
        SendBuffer(11) = &H0
        SendBuffer(12) = &H1
        SendBuffer(13) = &H0

        Dim NODE_ADD As UInt32

        Dim Baudrate As UInt32
        Dim i As Integer
        Dim index As Short = 0

        ' index always points at the last byte written. Each record fills index+1 to index+6, so
        ' after the four records index is 13 + 24 = 37.
        index = 13

        SendBuffer(index + 1) = 5
        SendBuffer(index + 2) = 3
        Baudrate = Val(ListViewComm.Items(1).SubItems(1).Text)

        For i = 0 To 3
            ' Each value goes out low byte first in four bytes, so a value of 9600 (0x2580) becomes
            ' 0x80, 0x25, 0x00, 0x00.
            SendBuffer(index + 3 + i) = (Baudrate \ (256 ^ i)) Mod 256
        Next
        index = index + 6

        SendBuffer(index + 1) = 5
        SendBuffer(index + 2) = 4
        ' Bits 3-4 hold the parity: N leaves them 0, A sets 0x08 and E sets 0x18. Bits 0-1 hold
        ' the word size, with 5 to 8 stored as 0 to 3, and bit 2 is set for two stop bits. For E,
        ' 8, 1 the byte is 0x18 Or 0x03 = 0x1B. Text that matches no branch leaves its bits at 0,
        ' the same as N, 5 or 1.
        serialFormat = 0
        Dim par As String = Me.ListViewComm.Items(2).SubItems(1).Text
        If par = "N" Then
            serialFormat = serialFormat And &H7
        ElseIf par = "A" Then
            serialFormat = serialFormat And &H7
            serialFormat = serialFormat Or &H8
        ElseIf par = "E" Then
            serialFormat = serialFormat And &H7
            serialFormat = serialFormat Or &H18
        End If
        ' Clears bits 0-1 before the word size is ORed in; the parity bits are kept.
        serialFormat = serialFormat And &HFC

        Dim ws As String = Me.ListViewComm.Items(3).SubItems(1).Text
        If ws = "5" Then
            serialFormat = serialFormat Or &H0
        ElseIf ws = "6" Then
            serialFormat = serialFormat Or &H1
        ElseIf ws = "7" Then
            serialFormat = serialFormat Or &H2
        ElseIf ws = "8" Then
            serialFormat = serialFormat Or &H3
        End If

        Dim sp As String = Me.ListViewComm.Items(4).SubItems(1).Text
        If sp = "1" Then
            serialFormat = serialFormat And &HFB
        ElseIf sp = "2" Then
            serialFormat = serialFormat Or &H4
        End If

        ' serialFormat is a Byte, so only the first of these four bytes can be non-zero.
        For i = 0 To 3
            SendBuffer(index + 3 + i) = (serialFormat \ (256 ^ i)) Mod 256
        Next
        index = index + 6

        SendBuffer(index + 1) = 5
        SendBuffer(index + 2) = 5
        NODE_ADD = Val(ListViewComm.Items(0).SubItems(1).Text)

        For i = 0 To 3
            SendBuffer(index + 3 + i) = (NODE_ADD \ (256 ^ i)) Mod 256
        Next
        index = index + 6

        SendBuffer(index + 1) = 5
        SendBuffer(index + 2) = 6
        Baudrate = Val(ListViewComm.Items(5).SubItems(1).Text)
        For i = 0 To 3
            SendBuffer(index + 3 + i) = (Baudrate \ (256 ^ i)) Mod 256
        Next
        index = index + 6
        ' The length is index + 1 = 38, so bytes 0 to 37 of the 201-byte buffer are sent.
        SendData(SendBuffer, 0, index + 1)
    End Sub

    ''' <summary>
    ''' Joins the receive rows as five comma-separated cells each, taken from columns 1 to 5; the
    ''' row number in column 0 is left out. CRLF goes between rows but not after the last one, and
    ''' an empty list adds no lines.
    ''' </summary>
    Public Function listRecToStr() As String
        Dim str As String = ""
        Dim i As Integer

        For i = 0 To ListViewRec.Items.Count - 1
            str = str & ListViewRec.Items(i).SubItems(1).Text & ","
            str = str & ListViewRec.Items(i).SubItems(2).Text & ","
            str = str & ListViewRec.Items(i).SubItems(3).Text & ","
            str = str & ListViewRec.Items(i).SubItems(4).Text & ","
            str = str & ListViewRec.Items(i).SubItems(5).Text
            If i < ListViewRec.Items.Count - 1 Then
                str = str & vbCrLf
            End If
        Next

        Return str
    End Function
    ''' <summary>
    ''' Holds the same rows as listRecToStr, led by a NUM line and keyed by zero-based position (0=,
    ''' 1=, ...) as btnOpen_Click reads them back. A comma inside a cell splits into extra fields
    ''' on load.
    ''' </summary>
    Public Function listRecToStr_S() As String
        ' The NUM line gives btnOpen_Click its loop count; with no rows, this line is the whole
        ' result.
        Dim str As String = "NUM=" & ListViewRec.Items.Count.ToString() & vbCrLf
        Dim i As Integer

        For i = 0 To ListViewRec.Items.Count - 1
            str = str & i.ToString() & "="
            str = str & ListViewRec.Items(i).SubItems(1).Text & ","
            str = str & ListViewRec.Items(i).SubItems(2).Text & ","
            str = str & ListViewRec.Items(i).SubItems(3).Text & ","
            str = str & ListViewRec.Items(i).SubItems(4).Text & ","
            str = str & ListViewRec.Items(i).SubItems(5).Text
            If i < ListViewRec.Items.Count - 1 Then
                str = str & vbCrLf
            End If
        Next

        Return str
    End Function
    ''' <summary>
    ''' Same layout as listRecToStr but with seven cells, taken from columns 1 to 7 of each transmit
    ''' row.
    ''' </summary>
    Public Function listSendToStr() As String
        Dim str As String = ""
        Dim i As Integer

        For i = 0 To ListViewSend.Items.Count - 1
            str = str & ListViewSend.Items(i).SubItems(1).Text & ","
            str = str & ListViewSend.Items(i).SubItems(2).Text & ","
            str = str & ListViewSend.Items(i).SubItems(3).Text & ","
            str = str & ListViewSend.Items(i).SubItems(4).Text & ","
            str = str & ListViewSend.Items(i).SubItems(5).Text & ","
            str = str & ListViewSend.Items(i).SubItems(6).Text & ","
            str = str & ListViewSend.Items(i).SubItems(7).Text
            If i < ListViewSend.Items.Count - 1 Then
                str = str & vbCrLf
            End If
        Next

        Return str
    End Function
    ''' <summary>
    ''' Save-file form of listSendToStr: a NUM line, then each row keyed by its zero-based position.
    ''' btnOpen_Click reads these back from the Trasmit CAN section.
    ''' </summary>
    Public Function listSendToStr_S() As String
        Dim str As String = "NUM=" & ListViewSend.Items.Count.ToString() & vbCrLf
        Dim i As Integer

        For i = 0 To ListViewSend.Items.Count - 1
            str = str & i.ToString() & "="
            str = str & ListViewSend.Items(i).SubItems(1).Text & ","
            str = str & ListViewSend.Items(i).SubItems(2).Text & ","
            str = str & ListViewSend.Items(i).SubItems(3).Text & ","
            str = str & ListViewSend.Items(i).SubItems(4).Text & ","
            str = str & ListViewSend.Items(i).SubItems(5).Text & ","
            str = str & ListViewSend.Items(i).SubItems(6).Text & ","
            str = str & ListViewSend.Items(i).SubItems(7).Text
            If i < ListViewSend.Items.Count - 1 Then
                str = str & vbCrLf
            End If
        Next

        Return str
    End Function
    ''' <summary>
    ''' Sends the receive rows as a CONFIG_SET packet with command byte 0x02. GetMapValue gets the
    ''' text from listRecToStr and writes it from offset 13. Its return value is taken as the number
    ''' of bytes written, so 13 + len bytes are sent. A return of 0 shows an error box and sends
    ''' nothing.
    ''' </summary>
    Public Sub DownLoadRec()
        Dim SendBuffer(404) As Byte

        SendBuffer(0) = Asc("C")
        SendBuffer(1) = Asc("O")
        SendBuffer(2) = Asc("N")
        SendBuffer(3) = Asc("F")
        SendBuffer(4) = Asc("I")
        SendBuffer(5) = Asc("G")
        SendBuffer(6) = Asc("_")
        SendBuffer(7) = Asc("S")
        SendBuffer(8) = Asc("E")
        SendBuffer(9) = Asc("T")
        SendBuffer(10) = &H0
        SendBuffer(11) = &H0
        SendBuffer(12) = &H2


        Dim len As Integer = GetMapValue(Me.listRecToStr, SendBuffer, 13)

        If len = 0 Then
            MsgBox("读取数据错误Rec!")
        Else
            SendData(SendBuffer, 0, 13 + len)
        End If
    End Sub
    ''' <summary>
    ''' Transmit counterpart of DownLoadRec: command byte 0x03, text from listSendToStr and payload
    ''' from GetMapValue2 at offset 13. A zero length likewise sends nothing.
    ''' </summary>
    Public Sub DownLoadSend()
        Dim SendBuffer(404) As Byte

        SendBuffer(0) = Asc("C")
        SendBuffer(1) = Asc("O")
        SendBuffer(2) = Asc("N")
        SendBuffer(3) = Asc("F")
        SendBuffer(4) = Asc("I")
        SendBuffer(5) = Asc("G")
        SendBuffer(6) = Asc("_")
        SendBuffer(7) = Asc("S")
        SendBuffer(8) = Asc("E")
        SendBuffer(9) = Asc("T")
        SendBuffer(10) = &H0
        SendBuffer(11) = &H0
        SendBuffer(12) = &H3
        Dim len As Integer = GetMapValue2(Me.listSendToStr, SendBuffer, 13)
        If len = 0 Then
            MsgBox("读取数据错误Send!")
        Else
            SendData(SendBuffer, 0, 13 + len)
        End If
    End Sub

    ''' <summary>
    ''' Appends a transmit row numbered Count + 1 with seven cells. All are 0 except column 4, the
    ''' address edited by txtSendAddr, which starts at 100. Deleting does not renumber, so a new row
    ''' can repeat an existing number.
    ''' </summary>
    Private Sub btnSendAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSendAdd.Click
        Dim index As Short = ListViewSend.Items.Count

        ListViewSend.Items.Add((index + 1).ToString())
        ListViewSend.Items(index).SubItems.Add("0")
        ListViewSend.Items(index).SubItems.Add("0")
        ListViewSend.Items(index).SubItems.Add("0")
        ListViewSend.Items(index).SubItems.Add("100")
        ListViewSend.Items(index).SubItems.Add("0")
        ListViewSend.Items(index).SubItems.Add("0")
        ListViewSend.Items(index).SubItems.Add("0")

    End Sub

    ''' <summary>
    ''' Appends a receive row numbered Count + 1 with five zero cells, matching the five columns
    ''' that listRecToStr reads.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim index As Short = ListViewRec.Items.Count

        ListViewRec.Items.Add((index + 1).ToString())
        ListViewRec.Items(index).SubItems.Add("0")
        ListViewRec.Items(index).SubItems.Add("0")
        ListViewRec.Items(index).SubItems.Add("0")
        ListViewRec.Items(index).SubItems.Add("0")
        ListViewRec.Items(index).SubItems.Add("0")

    End Sub

    ''' <summary>
    ''' While the TCP client reports a connection, each tick increments connectTime. From the third
    ''' tick on, a 13-byte CONFIG_GET packet with command byte 0x04 is sent, and since this method
    ''' never resets the count, that happens on every later tick. A lost connection only clears
    ''' isConnect.
    ''' </summary>
    Private Sub TimerConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerConnect.Tick
        If mTcp.Client.Connected Then
            connectTime = connectTime + 1
            If connectTime >= 3 Then
                Dim SendBuffer(20) As Byte
                SendBuffer(0) = Asc("C")
                SendBuffer(1) = Asc("O")
                SendBuffer(2) = Asc("N")
                SendBuffer(3) = Asc("F")
                SendBuffer(4) = Asc("I")
                SendBuffer(5) = Asc("G")
                SendBuffer(6) = Asc("_")
                SendBuffer(7) = Asc("G")
                SendBuffer(8) = Asc("E")
                SendBuffer(9) = Asc("T")
                SendBuffer(10) = &H0
                SendBuffer(11) = &H0
                SendBuffer(12) = &H4
                SendData(SendBuffer, 0, 13)
            End If
        Else
            isConnect = False
        End If
    End Sub

    ''' <summary>
    ''' Builds INI-style text: a Setting section from ListViewComm rows 0 to 5, then the receive and
    ''' transmit rows in the NUM and position form of the _S functions. The file is encoded as
    ''' GB2312 and overwritten, not appended to. Cancelling the dialog discards the text.
    ''' </summary>
    Private Sub btnSaveAs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
        Dim str As String = ""

        ' Section and key names here must match those read in btnOpen_Click, including
        ' "RS233/485 Baud" and "Trasmit CAN" as spelled. No SN key is written.
        str = "[Setting]" & vbCrLf
        str = str & "Node ID=" & ListViewComm.Items(0).SubItems(1).Text & vbCrLf
        str = str & "RS233/485 Baud=" & ListViewComm.Items(1).SubItems(1).Text & vbCrLf
        str = str & "Parity=" & ListViewComm.Items(2).SubItems(1).Text & vbCrLf
        str = str & "ByteSize=" & ListViewComm.Items(3).SubItems(1).Text & vbCrLf
        str = str & "StopBits=" & ListViewComm.Items(4).SubItems(1).Text & vbCrLf
        str = str & "CAN Baudrate=" & ListViewComm.Items(5).SubItems(1).Text & vbCrLf

        str = str & "[Receive CAN]" & vbCrLf
        str = str & listRecToStr_S() & vbCrLf

        str = str & "[Trasmit CAN]" & vbCrLf
        str = str & listSendToStr_S() & vbCrLf

        Me.SaveFileDialog1.InitialDirectory = Application.StartupPath
        SaveFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.RestoreDirectory = True
        SaveFileDialog1.FileName = ""

        If SaveFileDialog1.ShowDialog = DialogResult.OK Then
            Dim writer As New StreamWriter(SaveFileDialog1.FileName, False, Encoding.GetEncoding("gb2312"))
            writer.Write(str)
            writer.Close()
            MsgBox("Save As Success!")
        End If
    End Sub
    ''' <summary>
    ''' Reads a .cfg file written by btnSaveAs_Click back into the three list views through
    ''' Gloable.ReadINI. The existing receive and transmit rows are cleared first. Rows are rebuilt
    ''' as 1 to NUM from the keys 0 to NUM-1, so each row takes whatever ReadINI returns for its
    ''' position key.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        Dim fileName As String

        Me.OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Dim i As Integer
            Dim NUM As Short

            fileName = OpenFileDialog1.FileName

            Dim SN As String = Gloable.ReadINI(fileName, "Setting", "SN")
            ' The device tree is created only when it is empty: a node keyed "1" with the SN value
            ' as its caption, plus three child pages. A tree that already exists keeps its old
            ' caption.
            If Me.TreeViewDevices.Nodes.Count = 0 Then
                TreeViewDevices.Nodes.Add("1", SN, 1, 1)
                TreeViewDevices.Nodes("1").Nodes.Add("Communication Setting")
                TreeViewDevices.Nodes("1").Nodes.Add("Recieve CAN")
                TreeViewDevices.Nodes("1").Nodes.Add("Transmit CAN")
                TreeViewDevices.Nodes("1").ExpandAll()
            End If

            ' The six assignments below need newListViewComm to leave at least six rows in
            ' ListViewComm.
            newListViewComm()
            ListViewComm.Items(0).SubItems(1).Text = Gloable.ReadINI(fileName, "Setting", "Node ID")
            ListViewComm.Items(1).SubItems(1).Text = Gloable.ReadINI(fileName, "Setting", "RS233/485 Baud")
            ListViewComm.Items(2).SubItems(1).Text = Gloable.ReadINI(fileName, "Setting", "Parity")
            ListViewComm.Items(3).SubItems(1).Text = Gloable.ReadINI(fileName, "Setting", "ByteSize")
            ListViewComm.Items(4).SubItems(1).Text = Gloable.ReadINI(fileName, "Setting", "StopBits")
            ListViewComm.Items(5).SubItems(1).Text = Gloable.ReadINI(fileName, "Setting", "CAN Baudrate")


            ' NUM is a Short, and a value of 0 leaves the list empty after Clear.
            NUM = Val(Gloable.ReadINI(fileName, "Receive CAN", "NUM"))
            ListViewRec.Items.Clear()
            For i = 0 To NUM - 1
                ListViewRec.Items.Add((i + 1).ToString())
                Dim temp As String
                Dim result() As String
                temp = Gloable.ReadINI(fileName, "Receive CAN", i.ToString())
                ' Each comma-separated field becomes one cell, so a row gets as many cells as its
                ' line has fields rather than a fixed five.
                result = temp.Split(",")

                Dim j As Short
                For j = 0 To result.Length - 1
                    ListViewRec.Items(i).SubItems.Add(result(j))
                Next
            Next

            ' The section name must be spelled Trasmit CAN to match what btnSaveAs_Click writes.
            NUM = Val(Gloable.ReadINI(fileName, "Trasmit CAN", "NUM"))
            ListViewSend.Items.Clear()
            For i = 0 To NUM - 1
                ListViewSend.Items.Add((i + 1).ToString())
                Dim temp As String
                Dim result() As String
                temp = Gloable.ReadINI(fileName, "Trasmit CAN", i.ToString())
                result = temp.Split(",")

                Dim j As Short
                For j = 0 To result.Length - 1
                    ListViewSend.Items(i).SubItems.Add(result(j))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes every selected transmit row; the remaining rows keep their numbers in column 0.
    ''' </summary>
    Private Sub btnSendDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSendDelete.Click
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lfs As System.Windows.Forms.ListView.SelectedListViewItemCollection = Me.ListViewSend.SelectedItems

        For Each lf In lfs
            lf.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Same as btnSendDelete_Click, but for the receive list.
    ''' </summary>
    Private Sub btnRecDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRecDelete.Click
        Dim lf As System.Windows.Forms.ListViewItem
        Dim lfs As System.Windows.Forms.ListView.SelectedListViewItemCollection = Me.ListViewRec.SelectedItems

        For Each lf In lfs
            lf.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Prepares the application download panel by resetting the progress to 0 and showing mdeviceSn
    ''' in labSn. The download itself starts from btnOpenFile_Click.
    ''' </summary>
    Private Sub btnDownApp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownApp.Click
        ProgressBar1.Value = 0
        PanelDownPro.Visible = True
        Me.labSn.Text = "DeviceSN:" & mdeviceSn
    End Sub

    ''' <summary>
    ''' Runs downApp and reports its Boolean result in a message box. The panel is hidden afterwards
    ''' whether the download succeeded or not.
    ''' </summary>
    Private Sub btnOpenFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        If Not downApp() Then
            MsgBox("down app fault")
        Else
            MsgBox("down app success")
        End If
        PanelDownPro.Visible = False

    End Sub

End Class
