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
