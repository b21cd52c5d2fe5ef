<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The rules the jobs rest on: CRC and page check, hex and number checks, INI, maps.</summary>
Public Class RulesTests

    <Fact>
    Public Sub Crc16AndPageCheck()
        Assert.Equal(&H4B37, CInt(Gloable.CRC16(Text.Encoding.ASCII.GetBytes("123456789"), 9)))
        Assert.Equal(1, Gloable.CHKPage(New Byte() {1, 3, 0, 0, &HD8, &HF1, &H1B}, 7))
        Assert.Equal(0, Gloable.CHKPage(New Byte() {1, 3, 0, 0, &HD8, &HF2, &H1B}, 7))
        Assert.Equal(0, Gloable.CHKPage(New Byte() {1, 3, 0, 0, &HD8, &HF1, &H1C}, 7))
    End Sub

    <Fact>
    Public Sub HexAndNumberChecks()
        Assert.True(Gloable.CHKdat(" 7F "))
        Assert.True(Gloable.CHKdat("A"))
        Assert.False(Gloable.CHKdat("7f"))
        Assert.False(Gloable.CHKdat(""))
        Assert.False(Gloable.CHKdat("100"))
        Assert.False(Gloable.CHKdat("G1"))
        Assert.True(Gloable.chkNum("0123"))
        Assert.False(Gloable.chkNum(""))
        Assert.False(Gloable.chkNum("-1"))
        Assert.Equal(31, Gloable.HexToDec("1f"))
        Assert.Equal(16, Gloable.HexToDec("1G"))
    End Sub

    <Fact>
    Public Sub ReadIniFindsSectionAndKeyInAnyCaseAndCutsTheValue()
        Dim file As String = TempFile(".cfg", "[Setting]" & vbCrLf & "Node ID=5" & vbCrLf & "[Receive CAN]" & vbCrLf & "NUM=1" & vbCrLf & "0=181,0,0,10,2" & vbCrLf)
        Assert.Equal("5", Gloable.ReadINI(file, "setting", "NODE ID"))
        Assert.Equal("181,0,0,10,2", Gloable.ReadINI(file, "Receive CAN", "0"))
        Assert.Equal("", Gloable.ReadINI(file, "Setting", "NUM"))
        Assert.Equal("", Gloable.ReadINI(file, "Trasmit CAN", "NUM"))
        Assert.Equal("", Gloable.ReadINI(file & ".missing", "Setting", "Node ID"))
    End Sub

    <Fact>
    Public Sub ReceiveMapParsesShowsAndRejects()
        Ui.Run(Sub(ui)
                   Dim form As New frmModbusRtu()
                   Dim buf(400) As Byte
                   Assert.Equal(17, form.GetMapValue("181,1,2,1F,3" & vbCrLf & "12345678,0,0,8,4", buf))
                   Assert.Equal(New Byte() {2, &H81, 1, 0, 0, 1, 2, &H1F, 3, &H78, &H56, &H34, &H12, 0, 0, 8, 4}, buf.Take(17))
                   Assert.Equal("0181, 1, 2,1F, 3" & vbCrLf & "12345678, 0, 0,08, 4", form.MapValueToStr(buf(0), buf, 1))
                   ' What is shown parses back to the same bytes, inner zero bytes of the id kept,
                   ' and a trailing line break leaves no empty line.
                   Dim row As Byte() = {1, &H81, 0, 1, 0, 1, 2, &H1F, 3}
                   Assert.Equal("010081, 1, 2,1F, 3", form.MapValueToStr(1, row, 1))
                   Assert.Equal(9, form.GetMapValue(form.MapValueToStr(1, row, 1) & vbCrLf, buf))
                   Assert.Equal(row, buf.Take(9))
                   Assert.Equal(0, form.GetMapValue("181,1,2,1F", buf))
                   Assert.Equal(0, form.GetMapValue(String.Join(vbLf, Enumerable.Repeat("181,1,2,1F,3", 33)), buf))
                   Assert.Equal(0, form.GetMapValue("18X,1,2,1F,3", buf))
               End Sub)
    End Sub

    <Fact>
    Public Sub TransmitMapParsesShowsAndRejects()
        Ui.Run(Sub(ui)
                   Dim form As New frmModbusRtu()
                   Dim buf(400) As Byte
                   Assert.Equal(12, form.GetMapValue2("12345678,1,0,1A3,8,1,1000", buf))
                   Assert.Equal(New Byte() {1, &H78, &H56, &H34, &H12, 1, 0, &HA3, 8, 1, &HE8, 3}, buf.Take(12))
                   Assert.Equal("12345678, 1, 0,1A3, 8, 1, 1000", form.MapValueToStr2(buf(0), buf, 1))
                   Dim row As Byte() = {1, &H78, 0, &H34, &H12, 1, 0, &H30, 8, 1, &HE8, 3}
                   Assert.Equal("12340078, 1, 0,130, 8, 1, 1000", form.MapValueToStr2(1, row, 1))
                   Assert.Equal(12, form.GetMapValue2(form.MapValueToStr2(1, row, 1) & vbCrLf, buf))
                   Assert.Equal(row, buf.Take(12))
                   Assert.Equal(0, form.GetMapValue2("12345678,1,0,1A3,8,1", buf))
                   Assert.Equal(0, form.GetMapValue2(String.Join(vbLf, Enumerable.Repeat("201,0,0,130,8,0,0", 33)), buf))
                   Assert.Equal(0, form.GetMapValue2("1234567X,1,0,1A3,8,1,1000", buf))
                   ' An address under 100 hex does not parse.
                   Assert.Equal(0, form.GetMapValue2("201,0,0,50,8,0,0", buf))
               End Sub)
    End Sub
End Class
