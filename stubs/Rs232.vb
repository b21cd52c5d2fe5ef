' Stand-in for the Rs232 serial-port class that frmModbusRtu is written against (outside code that
' wraps Windows' serial API and can't be had here). It holds only the members the form calls and
' moves the bytes for real: port n is the device file named by the environment variable COM<n>
' when that is set, else /dev/ttyS<n-1>. A FileStream on that file carries the bytes; poll(2)
' bounds each Read by Timeout. Line settings (baud, bits, parity, DTR, RTS) are kept, not applied.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Rs232

    Public Enum DataStopBit
        StopBit_1 = 1
    End Enum

    Public Enum DataParity
        Parity_None = 0
        Parity_Even = 2
    End Enum

    Public Enum PurgeBuffers
        TxClear = 4
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public REvents As Short
    End Structure

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function poll(ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
    End Function

    Private Const POLLIN As Short = 1

    Private mStream As FileStream
    Private mInput As Byte() = New Byte() {}

    Public Property Port As Integer
    Public Property BaudRate As Integer
    Public Property DataBit As Integer
    Public Property StopBit As DataStopBit
    Public Property Parity As DataParity
    ''' <summary>How long a Read waits for bytes, in milliseconds.</summary>
    Public Property Timeout As Integer
    Public Property Dtr As Boolean
    Public Property Rts As Boolean

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mStream IsNot Nothing
        End Get
    End Property

    ''' <summary>The bytes of the last Read.</summary>
    Public ReadOnly Property InputStream As Byte()
        Get
            Return mInput
        End Get
    End Property

    Public Sub Open()
        If mStream IsNot Nothing Then
            Throw New InvalidOperationException("COM" & Port & " is already open")
        End If
        Dim path As String = Environment.GetEnvironmentVariable("COM" & Port)
        If String.IsNullOrEmpty(path) Then path = "/dev/ttyS" & (Port - 1)
        mStream = New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
    End Sub

    Public Sub Close()
        Dim stream As FileStream = mStream
        mStream = Nothing
        If stream IsNot Nothing Then stream.Dispose()
    End Sub

    Public Sub Write(ByVal data As Byte())
        mStream.Write(data, 0, data.Length)
        mStream.Flush()
    End Sub

    ''' <summary>
    ''' Reads up to count bytes that arrive within Timeout into InputStream, and returns how many
    ''' came (0 when none did, or when the port is closed).
    ''' </summary>
    Public Function Read(ByVal count As Integer) As Integer
        Dim stream As FileStream = mStream
        mInput = New Byte() {}
        If stream Is Nothing Then Return 0
        Try
            Dim fd As New PollFd With {.Fd = stream.SafeFileHandle.DangerousGetHandle().ToInt32(), .Events = POLLIN}
            If poll(fd, 1, Timeout) <= 0 OrElse (fd.REvents And POLLIN) = 0 Then Return 0
            Dim buffer(count - 1) As Byte
            Dim n As Integer = stream.Read(buffer, 0, count)
            ReDim Preserve buffer(n - 1)
            mInput = buffer
            Return n
        Catch ex As ObjectDisposedException
            Return 0
        End Try
    End Function

    ''' <summary>Writes go straight to the device file, so no transmit bytes are left to clear.</summary>
    Public Sub PurgeBuffer(ByVal which As PurgeBuffers)
    End Sub

End Class
