Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Runs a test on its own UI thread, with a WinForms timer that answers what the program puts up:
''' each message box is noted and closed, each Open/Save dialog gets the next name from Files (or
''' is cancelled), and any other form is handed to Answer.
''' </summary>
Friend Class Ui
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Files As New Queue(Of String)
    Public Answer As Action(Of Form)

    Public Shared Sub Run(ByVal body As Action(Of Ui))
        Dim ui As New Ui
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim thread As New Thread(
            Sub()
                Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler timer.Tick, AddressOf ui.Tick
                timer.Start()
                Try
                    body(ui)
                Catch ex As Exception
                    failure = ExceptionDispatchInfo.Capture(ex)
                End Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    f.Close()
                Next
                timer.Stop()
            End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>Pumps messages for the given time, so that the timer can answer what is shown.</summary>
    Public Shared Sub Pump(ByVal milliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        While Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private mBusy As Boolean

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        If mBusy Then Return
        mBusy = True
        Try
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not f.Visible Then Continue For
                If f.GetType().Name = "MessageBoxForm" Then
                    Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                    CType(f.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Button())(0).PerformClick()
                    Exit For
                End If
                Dim controls As List(Of Control) = AllControls(f)
                Dim accept As Button = controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open" OrElse b.Text = "Save")
                Dim name As ComboBox = controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle <> ComboBoxStyle.DropDownList)
                If accept IsNot Nothing AndAlso name IsNot Nothing Then
                    If Files.Count = 0 Then
                        f.Close()
                    Else
                        name.Text = Files.Dequeue()
                        accept.PerformClick()
                    End If
                ElseIf Answer IsNot Nothing Then
                    Answer(f)
                End If
            Next
        Finally
            mBusy = False
        End Try
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each c As Control In parent.Controls
            found.Add(c)
            found.AddRange(AllControls(c))
        Next
        Return found
    End Function
End Class
