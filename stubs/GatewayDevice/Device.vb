' Stand-in for the serial-to-CAN gateway device: it answers the configuration program on a serial
' line made on this machine (a pseudo-terminal pair) with the frames the program sends and checks.
' It keeps what it is told (settings, tables, images, pages) so that it can be read back; it is not
' a CAN or Modbus implementation. With Bootloader set it plays the STM32 ROM bootloader instead.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' A background thread waits on the master side of a pseudo-terminal and appends what arrives to
''' mBuf, then hands the front of the buffer to TakeBoot or TakeFrame until one of them returns 0.
''' Each returns how many bytes it consumed: 0 means wait for more, and 1 skips an unknown byte.
''' Replies leave through Send, which writes nothing while Mute is set. The public fields keep what
''' the program wrote, so a test can read them back after Start.
''' </summary>
Public Class Device
    Implements IDisposable

    Private Const ACK As Byte = &H79
    Private Const NACK As Byte = &H1F

    ' What the device is: mode 1 app update, 2 configuration; version 1 old CMB232, 2 CONFIG.
    Public Mode As Byte = 2
    Public Version As Byte = 2
    Public SerialNumber As String = "GW202612001"
    Public Bootloader As Boolean
    ''' <summary>While set, frames are taken but not answered.</summary>
    Public Mute As Boolean

    ' CONFIG protocol, selector 1: fields 3 serial baud index, 4 format bits, 5 node id, 6 CAN baud.
    Public ReadOnly Settings As New Dictionary(Of Byte, UInteger) From {{3, 7}, {4, &H3}, {5, 1}, {6, 3}}
    ' Selector 2 rows (id 4 LE, ext, rtr, address, length) and selector 3 rows (id 4 LE, ext, rtr,
    ' address, length, trace, timer 2 LE).
    Public ReadOnly ReceiveRows As New List(Of Byte()) From {
        New Byte() {&H81, 1, 0, 0, 0, 0, &H10, 2}, New Byte() {&H82, 1, 0, 0, 0, 0, &H20, 4}}
    Public ReadOnly TransmitRows As New List(Of Byte()) From {
        New Byte() {&H1, 2, 0, 0, 0, 0, &H30, 8, 0, &HE8, 3}}

    ' Old protocol: version in hundredths and the 26 settings (not the defaults, so a read shows).
    Public OldVersion As Integer = 215
    Public ReadOnly OldSettings As Byte() = {3, 2, 0, 0, 3, 4, 5, 5, 2, 2, &H78, &H56, &H34, &H12,
        2, 1, 0, 0, &HFF, &HFF, &H23, 1, 0, 0, &H7E, &HD}

    ' App update (0A frames), serial number write (0A 05) and the STM32 app download (1A frames).
    Public ReadOnly AppImage(40960) As Byte
    Public AppLength As Integer = -1
    Public WrittenSn As String
    Public Stm32Length As Integer = -1
    Public ReadOnly Stm32Image As New List(Of Byte)
    Public Stm32Done As Boolean

    ' ROM bootloader: flash from 0x08000000, and what it was told to do.
    Public ReadOnly Flash(131071) As Byte
    Public Erased As Boolean
    Public GoAddress As Integer = -1
    Public ReadProtected As Boolean = True

    Private mMaster As Integer = -1
    Private mSlave As Integer = -1
    Private mLink As String
    Private mThread As Thread
    Private mStop As Boolean
    Private ReadOnly mBuf As New List(Of Byte)
    Private mSynced As Boolean
    Private mBootState As String = ""
    Private mWriteAddress As Integer

    ''' <summary>Makes the line and links its far end at link, then answers until Dispose.</summary>
    Public Sub Start(ByVal link As String)
        For i As Integer = 0 To Flash.Length - 1
            Flash(i) = &HFF
        Next
        mMaster = posix_openpt(O_RDWR Or O_NOCTTY)
        If mMaster < 0 OrElse grantpt(mMaster) <> 0 OrElse unlockpt(mMaster) <> 0 Then
            Throw New InvalidOperationException("no pseudo-terminal")
        End If
        Dim slavePath As String = Marshal.PtrToStringAnsi(ptsname(mMaster))
        ' Kept open here so the line survives the program closing and reopening its end; raw, so
        ' every byte passes unchanged.
        mSlave = open(slavePath, O_RDWR Or O_NOCTTY)
        Dim tio(255) As Byte
        tcgetattr(mSlave, tio)
        cfmakeraw(tio)
        tcsetattr(mSlave, 0, tio)
        IO.File.Delete(link)
        If symlink(slavePath, link) <> 0 Then Throw New InvalidOperationException("cannot link " & link)
        mLink = link
        mThread = New Thread(AddressOf Serve) With {.IsBackground = True}
        mThread.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mStop = True
        If mThread IsNot Nothing Then mThread.Join()
        If mMaster >= 0 Then close(mMaster)
        If mSlave >= 0 Then close(mSlave)
        If mLink IsNot Nothing Then IO.File.Delete(mLink)
    End Sub

    Private Sub Serve()
        Dim chunk(4095) As Byte
        While Not mStop
            Dim fds As New PollFd With {.Fd = mMaster, .Events = 1}
            If poll(fds, 1, 50) <= 0 Then Continue While
            Dim n As Integer = read(mMaster, chunk, New IntPtr(chunk.Length)).ToInt32()
            If n <= 0 Then Continue While
            SyncLock mBuf
                For i As Integer = 0 To n - 1
                    mBuf.Add(chunk(i))
                Next
                Dim taken As Integer
                Do While mBuf.Count > 0
                    taken = If(Bootloader, TakeBoot(), TakeFrame())
                    If taken = 0 Then Exit Do
                    mBuf.RemoveRange(0, taken)
                Loop
            End SyncLock
        End While
    End Sub

    Private Sub Send(ByVal reply As Byte())
        If Not Mute Then write(mMaster, reply, New IntPtr(reply.Length))
    End Sub

    ''' <summary>Takes one gateway frame from the front of the buffer: the bytes it used, 0 to wait.</summary>
    Private Function TakeFrame() As Integer
        Dim b As List(Of Byte) = mBuf
        Dim need As Integer
        Select Case b(0)
            Case &HA : need = 10
                If b.Count > 1 AndAlso b(1) = 2 Then need = 133
                If b.Count > 1 AndAlso b(1) = 5 Then need = 19
            Case &H10 : need = 13
            Case &H1A : need = 8
                If b.Count > 1 AndAlso b(1) = 3 Then need = 69
            Case 1 : need = 7
                If b.Count > 1 AndAlso b(1) = 6 Then need = 31
            Case AscW("C"c) : need = 13
                If b.Count >= 14 AndAlso Text(0, 10) = "CONFIG_SET" Then
                    need = If(b(12) = 1, 38, 14 + b(13) * If(b(12) = 2, 8, 11))
                End If
            Case Else : Return 1
        End Select
        If b.Count < need Then Return 0
        Dim f As Byte() = b.GetRange(0, need).ToArray()
        Select Case f(0)
            Case &HA : AppFrame(f)
            Case &H10 : f(6) = If(f(5) = &H14, Mode, Version) : Send(f)
            Case &H1A : Stm32Frame(f)
            Case 1 : OldFrame(f)
            Case Else
                If Text(0, 10) = "CONFIG_GET" Then
                    ConfigGet(f(12))
                ElseIf Text(0, 10) = "CONFIG_SET" Then
                    ConfigSet(f)
                Else
                    Return 1
                End If
        End Select
        Return need
    End Function

    Private Function Text(ByVal start As Integer, ByVal count As Integer) As String
        Return Encoding.ASCII.GetString(mBuf.GetRange(start, Math.Min(count, mBuf.Count - start)).ToArray())
    End Function

    Private Sub AppFrame(ByVal f As Byte())
        Select Case f(1)
            Case 4
                Dim reply As New List(Of Byte) From {&HA, 4, 0, 0, 0}
                reply.AddRange(Encoding.ASCII.GetBytes(SerialNumber))
                Send(reply.ToArray())
                Return
            Case 2
                Array.Copy(f, 5, AppImage, f(2) + f(3) * 256, f(4))
            Case 3
                AppLength = f(2) + f(3) * 256
            Case 5
                WrittenSn = Encoding.ASCII.GetString(f, 3, f(2))
        End Select
        Send(f)
    End Sub

    Private Sub Stm32Frame(ByVal f As Byte())
        Select Case f(1)
            Case 1
                Dim reply As New List(Of Byte) From {&H1A, 1}
                reply.AddRange(Encoding.ASCII.GetBytes(SerialNumber))
                Send(reply.ToArray())
                Return
            Case 2
                Stm32Length = BitConverter.ToInt32(f, 2)
                Stm32Image.Clear()
            Case 3
                Stm32Image.AddRange(f.Skip(3).Take(f(2)))
            Case 4
                Stm32Done = True
        End Select
        Send(f)
    End Sub

    Private Sub ConfigGet(ByVal sel As Byte)
        Dim reply As New List(Of Byte)(Encoding.ASCII.GetBytes("CONFIG_ACK"))
        reply.AddRange(New Byte() {0, 0, sel, 0})
        Select Case sel
            Case 1
                For Each id As Byte In New Byte() {3, 4, 5, 6}
                    reply.AddRange(New Byte() {5, id})
                    reply.AddRange(BitConverter.GetBytes(Settings(id)))
                Next
            Case 2, 3
                Dim rows As List(Of Byte()) = If(sel = 2, ReceiveRows, TransmitRows)
                reply.Add(CByte(rows.Count))
                For Each row As Byte() In rows
                    reply.AddRange(row)
                Next
        End Select
        Send(reply.ToArray())
    End Sub

    Private Sub ConfigSet(ByVal f As Byte())
        Select Case f(12)
            Case 1
                For i As Integer = 14 To f.Length - 6 Step 6
                    If f(i) = 5 Then Settings(f(i + 1)) = BitConverter.ToUInt32(f, i + 2)
                Next
            Case 2, 3
                Dim rows As List(Of Byte()) = If(f(12) = 2, ReceiveRows, TransmitRows)
                Dim size As Integer = If(f(12) = 2, 8, 11)
                rows.Clear()
                For i As Integer = 0 To f(13) - 1
                    rows.Add(f.Skip(14 + i * size).Take(size).ToArray())
                Next
        End Select
        Dim reply As New List(Of Byte)(Encoding.ASCII.GetBytes("CONFIG_ACK"))
        reply.AddRange(New Byte() {0, 0, f(12)})
        Send(reply.ToArray())
    End Sub

    ''' <summary>Old CMB232 frames: 01 cmd ... CRCH CRCL 1B. A frame whose CRC fails is not answered.</summary>
    Private Sub OldFrame(ByVal f As Byte())
        Dim n As Integer = f.Length
        If f(n - 1) <> &H1B OrElse Crc16(f, n - 3) <> f(n - 3) * 256 + f(n - 2) Then Return
        Select Case f(1)
            Case 2
                SendOld(&H12, {CByte(OldVersion \ 256), CByte(OldVersion Mod 256)})
            Case 3
                SendOld(&H13, OldSettings)
            Case 6
                Array.Copy(f, 2, OldSettings, 0, OldSettings.Length)
                SendOld(&H16, OldSettings)
        End Select
    End Sub

    Private Sub SendOld(ByVal cmd As Byte, ByVal body As Byte())
        Dim reply As New List(Of Byte) From {1, cmd}
        reply.AddRange(body)
        Dim crc As Integer = Crc16(reply.ToArray(), reply.Count)
        reply.AddRange(New Byte() {CByte(crc \ 256), CByte(crc Mod 256), &H1B})
        Send(reply.ToArray())
    End Sub

    ''' <summary>CRC-16 with polynomial A001 (reflected), starting at FFFF.</summary>
    Public Shared Function Crc16(ByVal data As Byte(), ByVal count As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            crc = crc Xor data(i)
            For bit As Integer = 0 To 7
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function

    ''' <summary>
    ''' ROM bootloader: 7F syncs; then a command byte with its complement, and its arguments, each
    ''' step answered by ACK, or NACK where a complement or checksum fails. Before the sync it is
    ''' silent.
    ''' </summary>
    Private Function TakeBoot() As Integer
        Dim b As List(Of Byte) = mBuf
        Select Case mBootState
            Case ""
                If b(0) = &H7F Then mSynced = True : Send({ACK}) : Return 1
                If Not mSynced Then Return 1
                If b.Count < 2 Then Return 0
                If (b(0) Xor b(1)) <> &HFF Then Send({NACK}) : Return 2
                ' Erase, Write Memory and Go are carried out whatever ReadProtected holds. The
                ' STM32 ROM bootloader answers NACK to these commands while readout protection is
                ' active.
                Select Case b(0)
                    Case &H43 : mBootState = "erase"
                    Case &H31 : mBootState = "address"
                    Case &H21 : mBootState = "go"
                    ' Here readout unprotect and protect get a single ACK and only flip
                    ' ReadProtected. The STM32 ROM bootloader sends a second ACK once the
                    ' operation is done and then resets the chip, and unprotecting also
                    ' mass-erases the flash.
                    Case &H92 : ReadProtected = False
                    Case &H82 : ReadProtected = True
                    Case Else : Send({NACK}) : Return 2
                End Select
                Send({ACK})
                Return 2
            Case "erase"
                If b.Count < 2 Then Return 0
                mBootState = ""
                If b(0) = &HFF AndAlso b(1) = 0 Then
                    For i As Integer = 0 To Flash.Length - 1
                        Flash(i) = &HFF
                    Next
                    Erased = True
                    Send({ACK})
                Else
                    Send({NACK})
                End If
                Return 2
            Case "address", "go"
                If b.Count < 5 Then Return 0
                Dim state As String = mBootState
                mBootState = ""
                If (b(0) Xor b(1) Xor b(2) Xor b(3)) <> b(4) Then Send({NACK}) : Return 5
                Dim address As Integer = ((b(0) * 256 + b(1)) * 256 + b(2)) * 256 + b(3) - &H8000000
                If state = "go" Then
                    GoAddress = address
                Else
                    mWriteAddress = address
                    mBootState = "data"
                End If
                Send({ACK})
                Return 5
            Case Else ' "data": N, N + 1 bytes, XOR checksum of N and the bytes
                Dim count As Integer = b(0) + 1
                If b.Count < count + 2 Then Return 0
                mBootState = ""
                Dim sum As Byte = 0
                For i As Integer = 0 To count
                    sum = sum Xor b(i)
                Next
                If sum <> b(count + 1) Then Send({NACK}) : Return count + 2
                b.CopyTo(1, Flash, mWriteAddress, count)
                Send({ACK})
                Return count + 2
        End Select
    End Function

#Region "libc"
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public REvents As Short
    End Structure

    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function tcgetattr(ByVal fd As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Shared Sub cfmakeraw(ByVal termios As Byte())
    End Sub
    <DllImport("libc")> Private Shared Function tcsetattr(ByVal fd As Integer, ByVal actions As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Shared Function symlink(ByVal target As String, ByVal link As String) As Integer
    End Function
    <DllImport("libc")> Private Shared Function poll(ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As Integer
    End Function
#End Region

End Class
