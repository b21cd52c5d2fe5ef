Imports System
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports System.Threading
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Form is disposed even if disposing the component
        ' container throws.
        Try
            ' components is Nothing when the designer added no non-control components, so the
            ' check avoids a NullReferenceException.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs on both the disposing and finalizer paths, so the base class always releases
            ' its window handle.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Public mTcp As System.Net.Sockets.TcpClient
    Private mIPAddress As String
    ''' <summary>
    ''' Short tops out at 32767, so a port number above that will not fit in this field without
    ''' changing its type.
    ''' </summary>
    Private mPort As Short = 22080

    Private Const READ_BUFFER_SIZE As Integer = 1000
    ''' <summary>
    ''' VB array bounds are upper indices, not lengths, so this buffer holds 1001 bytes (0 to 1000),
    ''' one more than READ_BUFFER_SIZE. The same applies to inBuf and sendTmp.
    ''' </summary>
    Private readBuffer(READ_BUFFER_SIZE) As Byte
    ''' <summary>
    ''' Both flags start False, so code reading them before any connect or receive sees a not-ready
    ''' state.
    ''' </summary>
    Private RecOK As Boolean = False
    Private isConnect As Boolean = False
    Private UpdateColor As System.Drawing.Color = System.Drawing.Color.Red

    ''' <summary>
    ''' Created with the form, so it exists before InitializeComponent runs and before any handler
    ''' can use it.
    ''' </summary>
    Private moRS232 As New Rs232
    ''' <summary>
    ''' Nothing until a thread is assigned.
    ''' </summary>
    Private RecDataThread As System.Threading.Thread

    ''' <summary>
    ''' inBufIndex is the next write position in this buffer. It must stay within 0 to
    ''' READ_BUFFER_SIZE, or a write raises IndexOutOfRangeException.
    ''' </summary>
    Private inBuf(READ_BUFFER_SIZE) As Byte
    Private inBufIndex As Integer = 0
    Private RecWaitTimer As Integer = 0

    ''' <summary>
    ''' Fixed ten-byte message. Its length is part of what is sent, so adding or removing elements
    ''' changes the frame.
    ''' </summary>
    Private vOpen() As Byte = {10, 4, 0, 0, 0, 0, 0, 0, 0, 0}
    Private mdeviceSn As String = ""
    Private sendTmp(READ_BUFFER_SIZE) As Byte
    Private connectTime As Integer = 0
    Private HardVer As Integer
    Private Const RS232_CFG_LEN_VER201 As Integer = 26
    ''' <summary>
    ''' Holds 27 bytes (indices 0 to 26), RS232_CFG_LEN_VER201 plus one.
    ''' </summary>
    Private mCFG(RS232_CFG_LEN_VER201) As Byte

    ''' <summary>
    ''' Upper bound 30 gives 31 bytes, four more than mCFG. Changing RS232_CFG_LEN_VER201 resizes
    ''' mCFG and vWrite together.
    ''' </summary>
    Private vWrite(RS232_CFG_LEN_VER201 + 4) As Byte
    ''' <summary>
    ''' The last element is the frame's end byte &amp;H1B, which CHKPage also checks in the reply.
    ''' </summary>
    Private vRead() As Byte = {1, 3, 0, 0, 0, 0, &H1B}
    Private vVer() As Byte = {1, 2, 0, 0, 0, 0, &H1B}

    '升级程序所用

    Dim bin() As Byte
    ''' <summary>
    ''' Dim at class level declares a Private field, the same as the Private declarations above.
    ''' </summary>
    Dim BINLEN As Long
    Dim Slen As Long
    Dim LastPage As Long

    ''' <summary>
    ''' Declared without bounds, so this stays Nothing until it is assigned or ReDim'd. Indexing it
    ''' earlier throws a NullReferenceException. bin and Binfile behave the same way.
    ''' </summary>
    Dim Sendbuff() As Byte
    ''' <summary>
    ''' Upper bound 256 gives 257 bytes.
    ''' </summary>
    Dim Recvbuff(256) As Byte

    Dim Binfile() As Byte

    ''' <summary>
    ''' InitializeComponent must run before any control field above is touched, because until then
    ''' they are Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
