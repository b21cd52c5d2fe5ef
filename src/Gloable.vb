' Keeps the connection choices made at startup and the helpers that the device forms share. main
' shows dlgConnect and copies its device type, IP address and COM number into the module-level
' fields. It then runs at most one form, chosen by the device type, so those fields are set before
' any form reads them. The INI reader loads a whole file and scans it for a section and a key. The
' CRC routines compute and check a two-byte checksum over a frame, and the other functions
' validate or convert short hex and decimal strings.
Option Strict Off
Option Explicit On

Imports System.IO

Module Gloable
    Public gDeviceType As String

    Public gDeviceIP As String
    ''' <summary>
    ''' Serial port number, taken as the dialog's selected list index plus one, so the first entry
    ''' gives 1 and no selection gives 0.
    ''' </summary>
    Public gComNum As Integer

#Region "　ini file　不存在则创建，含Write，ReadINI 到 String"

    '读文本
    'Ini file 2 读到 String
    Private Function ReadFile(ByVal mFileName As String) As String
        Dim oFile As StreamReader = New StreamReader(mFileName, System.Text.Encoding.Default)
        Dim rStr As String
        rStr = oFile.ReadToEnd()
        oFile.Close()
        Return rStr
    End Function

    '读INI到String
    Private Function ReadIniFile(ByVal fileName As String) As String
        'ReadIniFile()　读取字符串
        If System.IO.File.Exists(fileName) Then
            Return ReadFile(fileName)
        Else
            Return ""
        End If
    End Function


    '读INI到String
    Public Function ReadINI(ByVal fileName As String, ByVal mItem As String, ByVal mContent As String) As String
        '参数： fileName 文件名 string 
        '       mItem ：　[ItemName]  在ItemString中匹配查找
        '       mContent: 查找含Content的行
        '  读文本一行： 
        Dim aStr As String = ""
        aStr = ReadIniFile(fileName)
        If aStr <> "" Then
            Return ReadFromString(aStr, mItem, mContent)
        Else
            Return ("")
        End If
    End Function

    'String to Readini
    Private Function ReadFromString(ByVal rStr As String, ByVal mItem As String, ByVal mContent As String) As String
        Dim blankChars() As Char = {" ", Chr(10), Chr(13), Chr(9)}
        Dim aStr, rIni As String
        Dim bStr() As String  '一行，分 ＝ 两部分, 再分
        Dim sectionStart As Integer
        Dim rL As Integer
        rIni = rStr
        rStr = rStr.ToUpper()
        mItem = mItem.ToUpper()
        mContent = mContent.ToUpper()
        '[]定为Item
        sectionStart = rStr.IndexOf("[" + mItem + "]")
        If sectionStart >= 0 Then
            aStr = rIni.Substring(sectionStart)
            ' Splitting on line feed leaves element 0 as the header line itself, which is why the
            ' scan starts at 1. The Trim removes any carriage return left at each line end.
            bStr = aStr.Split(vbLf)
            For rL = 1 To UBound(bStr)
                bStr(rL) = bStr(rL).Trim(blankChars)
                If bStr(rL).StartsWith("[") Then
                    Return ("")
                End If
                rStr = bStr(rL).ToUpper
                ' This is a prefix test, and the value is everything after the key plus one
                ' separator character, "" when nothing follows. For example, "Port=3" with key
                ' "port" gives "3".
                If rStr.StartsWith(mContent) Then
                    Return Mid(bStr(rL), mContent.Length + 2)
                End If
            Next rL
        Else
            Return ("")
        End If
        Return ("")
    End Function



#End Region


    <STAThread()>
    Sub main()
        Dim ModbusForm As frmModbus
        Dim ModbusRtuForm As frmModbusRtu
        Dim CANetForm As FrmCANet
        ' dlgConnect is used through its default instance, and nothing runs unless it returns OK.
        ' When the device box is empty, a message is shown but gDeviceType keeps its earlier
        ' value, so the Select normally matches no case and main returns.
        If dlgConnect.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If dlgConnect.cmbDeviceType.Text <> "" Then
                gDeviceType = dlgConnect.cmbDeviceType.Text
            Else
                MsgBox("Please select device!")
            End If

            gDeviceIP = dlgConnect.ipAddress
            gComNum = dlgConnect.cmbCom.SelectedIndex + 1

            Select Case gDeviceType
                Case "Modbus/Tcp-Can"
                    ModbusForm = New frmModbus()
                    Application.Run(ModbusForm)

                Case "Modbus/Rtu-Can"
                    ModbusRtuForm = New frmModbusRtu()
                    Application.Run(ModbusRtuForm)
                Case "CANet"
                    CANetForm = New FrmCANet()
                    Application.Run(CANetForm)
            End Select


        End If
    End Sub
#Region "CRC"

    ''' <summary>
    ''' Keeps a 16-bit register as two bytes, crcl high and crc low, both starting at &amp;HFF. Each
    ''' bit step shifts the pair right, carrying crcl's low bit into crc's top bit. If the bit
    ''' shifted out of crc was 1, it XORs the pair with &amp;HA001 (&amp;HA0 into crcl, &amp;H01
    ''' into crc). datalen is a Byte, so lengths must be 0 to 255.
    ''' </summary>
    Public Function CRC16(ByRef indata() As Byte, ByVal datalen As Byte) As UInt16
        Dim crc As Byte = &HFF
        Dim crcl As Byte = &HFF
        Dim i, j As Byte
        Dim tmp, tmp2 As Byte
        For i = 0 To datalen - 1
            crc = crc Xor indata(i)
            For j = 0 To 7
                tmp = crcl
                tmp2 = crc
                crcl = crcl \ 2
                crc = crc \ 2

                If tmp And &H1 Then
                    crc = crc Xor &H80
                End If

                If tmp2 And &H1 Then
                    crcl = crcl Xor &HA0
                    crc = crc Xor &H1
                End If

            Next
        Next
        Return crcl * 256 + crc
    End Function

    ''' <summary>
    ''' Returns 1 only when the frame starts with 1 and ends with &amp;H1B, and the two bytes before
    ''' that terminator, high byte first, equal CRC16 over everything before them. For example, a
    ''' 10-byte frame has its CRC taken over bytes 0 to 6 and compared with bytes 7 and 8.
    ''' </summary>
    Public Function CHKPage(ByVal mbuf() As Byte, ByVal mLen As Integer) As Integer
        Dim crc As UInt16
        crc = CRC16(mbuf, mLen - 3)
        If mbuf(0) = 1 And mbuf(mLen - 1) = &H1B Then
            If mbuf(mLen - 3) * 256 + mbuf(mLen - 2) = crc Then
                Return 1
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

#End Region


    ''' <summary>
    ''' After trimming, accepts one or two characters that are each a digit or an upper-case A to F.
    ''' Lower-case letters, an empty string and longer input all return False.
    ''' </summary>
    Public Function CHKdat(ByVal v As String) As Boolean
        Dim v1 As String
        v = Trim(v)
        If v.Length = 1 Then
            If Asc(v) >= Asc("0") And Asc(v) <= Asc("9") Or Asc(v) >= Asc("A") And Asc(v) <= Asc("F") Then
                Return True
            Else
                Return False
            End If
        ElseIf v.Length = 2 Then
            v1 = Mid(v, 1, 1)
            If Asc(v1) >= Asc("0") And Asc(v1) <= Asc("9") Or Asc(v1) >= Asc("A") And Asc(v1) <= Asc("F") Then
                v1 = Mid(v, 2, 1)
                If Asc(v1) >= Asc("0") And Asc(v1) <= Asc("9") Or Asc(v1) >= Asc("A") And Asc(v1) <= Asc("F") Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
        Return False
    End Function

    Public Function chkNum(ByVal v As String) As Boolean
        If v.Length > 0 Then
            Dim i As Integer
            For i = 1 To v.Length
                If Asc(Mid(v, i, 1)) < Asc("0") Or Asc(Mid(v, i, 1)) > Asc("9") Then
                    Return False
                End If

            Next
        Else
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Adds each digit times 16 raised to its position from the right, so "1F" gives 1*16 + 15 =
    ''' 31. Any character that is not a hex digit counts as 0 but still takes a position, so "G1"
    ''' gives 1.
    ''' </summary>
    Public Function HexToDec(ByVal value As String) As Integer
        value = value.ToUpper()
        HexToDec = 0
        Dim i As Integer
        Dim temp As Integer
        For i = 0 To value.Length - 1
            temp = 0
            Select Case (value(i))
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    temp = Val(value(i))
                Case "A"
                    temp = 10
                Case "B"
                    temp = 11
                Case "C"
                    temp = 12
                Case "D"
                    temp = 13
                Case "E"
                    temp = 14
                Case "F"
                    temp = 15
            End Select
            HexToDec = HexToDec + temp * 16 ^ (value.Length - 1 - i)
        Next
    End Function

End Module
