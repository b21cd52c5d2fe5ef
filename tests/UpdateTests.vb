''' <summary>J18 to J22: firmware update, and the jobs behind hidden buttons.</summary>
Public Class UpdateTests

    Private Shared Function Image(ByVal length As Integer) As Byte()
        Return Enumerable.Range(0, length).Select(Function(i) CByte((i * 7 + 3) Mod 256)).ToArray()
    End Function

    <Fact>
    Public Sub J18_FirmwareUpdateSendsTheImage()
        WithForm(Sub(ui, form, device)
                     Dim bin As Byte() = Image(300)
                     form.btnDownApp.PerformClick()
                     ui.Files.Enqueue(TempFile(".bin", bytes:=bin))
                     form.btnOpenFile.PerformClick()
                     Assert.Equal({"down app success"}, ui.Messages)
                     Assert.Equal(100, form.ProgressBar1.Value)
                     Assert.Equal(300, device.AppLength)
                     Assert.Equal(bin, device.AppImage.Take(300))
                 End Sub, Sub(d) d.Mode = 1)
    End Sub

    <Fact>
    Public Sub J18_DeviceThatStopsAnsweringOrAnImageTooLargeFailsTheUpdate()
        WithForm(Sub(ui, form, device)
                     form.btnDownApp.PerformClick()
                     ui.Files.Enqueue(TempFile(".bin", bytes:=Image(41000)))
                     form.btnOpenFile.PerformClick()
                     Assert.Equal({"down app fault"}, ui.Messages)
                     form.btnDownApp.PerformClick()
                     device.Mute = True
                     ui.Files.Enqueue(TempFile(".bin", bytes:=Image(300)))
                     form.btnOpenFile.PerformClick()
                     Assert.Equal({"down app fault", "down Device app Fault!", "down app fault"}, ui.Messages)
                     Assert.Equal(-1, device.AppLength)
                 End Sub, Sub(d) d.Mode = 1)
    End Sub

    <Fact>
    Public Sub J19_WriteSerialNumber()
        WithForm(Sub(ui, form, device)
                     form.btnDownApp.PerformClick()
                     form.btnWriteSn.Visible = True
                     form.btnWriteSn.PerformClick()
                     Assert.Equal({"Write SN Success"}, ui.Messages)
                     Assert.Equal("UGP3152115071001", device.WrittenSn)
                 End Sub, Sub(d) d.Mode = 1)
    End Sub

    <Fact>
    Public Sub J20_BaseSettingsAndMapsOnPanel4()
        WithForm(Sub(ui, form, device)
                     form.Panel4.Visible = True
                     form.txtIP.Text = "9.0.0.0"
                     form.txtMask.Text = "27.0.0.0"
                     form.txtGateWay.Text = "5.0.0.0"
                     form.txtCanBaud.Text = "500000"
                     form.btnSetBase.PerformClick()
                     form.txtRecMap.Text = "181,1,2,1F,3"
                     form.btnSetRec.PerformClick()
                     Ui.Pump(300)
                     form.txtRecMap.Text = "12345678,1,0,1A3,8,1,1000"
                     form.btnSetSend.PerformClick()
                     Ui.Pump(300)
                     Assert.Equal(New UInteger() {9, &H1B, 5, 500000}, {device.Settings(3), device.Settings(4), device.Settings(5), device.Settings(6)})
                     Assert.Equal({New Byte() {&H81, 1, 0, 0, 1, 2, &H1F, 3}}, device.ReceiveRows)
                     Assert.Equal({New Byte() {&H78, &H56, &H34, &H12, 1, 0, &HA3, 8, 1, &HE8, 3}}, device.TransmitRows)
                     ' After the upload's acknowledgement, a reply that comes late is still waited
                     ' for: the device answers only the same request made half a second later.
                     form.btnUpLoad.PerformClick()
                     device.Mute = True
                     Using late As New Threading.Timer(
                         Sub(state)
                             device.Mute = False
                             Using line As New IO.FileStream(Environment.GetEnvironmentVariable("COM1"), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
                                 line.Write(Text.Encoding.ASCII.GetBytes("CONFIG_GET" & ChrW(0) & ChrW(0) & ChrW(2)), 0, 13)
                             End Using
                         End Sub, Nothing, 500, Threading.Timeout.Infinite)
                         form.btnReadRec.PerformClick()
                     End Using
                     Assert.Equal("0181, 1, 2,1F, 3", form.txtRecMap.Text)
                     form.btnReadSend.PerformClick()
                     Assert.Equal("12345678, 1, 0,1A3, 8, 1, 1000", form.txtRecMap.Text)
                     ui.Files.Enqueue(TempFile(".map", "181,1,2,1F,3" & vbCrLf & "182,0,0,20,4"))
                     form.btnOpen1.PerformClick()
                     Assert.Equal("0181, 1, 2,1F, 3" & vbCrLf & "0182, 0, 0,20, 4", form.txtRecMap.Text)
                     ui.Files.Enqueue(TempFile(".map", "201,0,0,130,8,0,1000"))
                     form.btnOpen2.PerformClick()
                     Assert.Equal("0201, 0, 0,130, 8, 0, 1000", form.txtRecMap.Text)
                     ui.Files.Enqueue(TempFile(".map", "201,0,0"))
                     form.btnOpen1.PerformClick()
                     Assert.Equal({"UpLoad Data Success!", "读取数据错误!"}, ui.Messages)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J21_Stm32AppDownload()
        WithForm(Sub(ui, form, device)
                     Dim bin As Byte() = Image(200)
                     form.Button2.Visible = True
                     ' An image too large for the buffer is not sent.
                     ui.Files.Enqueue(TempFile(".bin", bytes:=Image(41000)))
                     form.Button2.PerformClick()
                     Assert.Equal(-1, device.Stm32Length)
                     ui.Files.Enqueue(TempFile(".bin", bytes:=bin))
                     form.Button2.PerformClick()
                     ' The port is already open from the connect on load.
                     Assert.Equal({"打开 COM1口失败", "打开 COM1口失败", SN}, ui.Messages)
                     Assert.Equal(100, form.ProgressBar1.Value)
                     Assert.Equal(200, device.Stm32Length)
                     Assert.Equal(bin, device.Stm32Image)
                     Assert.True(device.Stm32Done)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J22_RomBootloaderWritesPagesAndJumps()
        WithForm(Sub(ui, form, device)
                     Assert.Equal({"连接设备失败"}, ui.Messages)
                     ' Past 64 KB, so pages from 256 on carry their index's high byte too.
                     Dim bin As Byte() = Image(65800)
                     form.Panel6.Visible = True
                     form.btnOpenCom.PerformClick()
                     Assert.Equal("Connect ok", form.Labstate.Text)
                     ui.Files.Enqueue(TempFile(".bin", bytes:=bin))
                     form.btnOpenHex.PerformClick()
                     form.CheckJUMP.Checked = True
                     form.btnWriteHEX.PerformClick()
                     Assert.StartsWith("Total time: ", form.Labstate.Text)
                     Assert.True(device.Erased)
                     Assert.Equal(bin.Concat(Enumerable.Repeat(CByte(&HFF), 66048 - 65800)), device.Flash.Take(66048))
                     Assert.Equal(0, device.GoAddress)
                     form.btnUnReadProtect.PerformClick()
                     Assert.Equal({"un read ok", "False"}, {form.Labstate.Text, device.ReadProtected.ToString()})
                     form.btnSetReadProtect.PerformClick()
                     Assert.Equal({"set read ok", "True"}, {form.Labstate.Text, device.ReadProtected.ToString()})
                     Assert.Equal({"连接设备失败"}, ui.Messages)
                 End Sub, Sub(d) d.Bootloader = True)
    End Sub

    <Fact>
    Public Sub J22_PageThatIsNotAnsweredStopsTheWrite()
        WithForm(Sub(ui, form, device)
                     form.Panel6.Visible = True
                     form.btnOpenCom.PerformClick()
                     ui.Files.Enqueue(TempFile(".bin", bytes:=Image(1000)))
                     form.btnOpenHex.PerformClick()
                     ' The device falls silent once the flash is erased.
                     Dim watch As New Threading.Thread(Sub()
                                                           While Not device.Erased
                                                               Threading.Thread.Sleep(1)
                                                           End While
                                                           device.Mute = True
                                                       End Sub)
                     watch.Start()
                     form.btnWriteHEX.PerformClick()
                     watch.Join()
                     Assert.Equal("Write flash error", ui.Messages.Last())
                     Assert.Equal(Drawing.Color.Red, form.Labstate.BackColor)
                 End Sub, Sub(d) d.Bootloader = True)
    End Sub
End Class
