' Stand-in for System.IO.Ports.SerialPort, with the members src/SMSBxx2.vb calls (Mono's throws on
' DiscardNull and ReceivedBytesThreshold and cannot open a pseudo-terminal). Compiled into the
' program's root namespace on this build only (see README.md), so SMSBxx2.vb binds to it. Open
' connects over TCP to the unit stand-in that announces the port in the devices folder
' (Devices.vb); the line settings do nothing there.
Imports System.Net.Sockets

Friend Class SerialPort
    Implements IDisposable

    Private ReadOnly PortName As String
    Private Client As TcpClient
    Private ReadOnly Buffer(4095) As Byte
    Private Count, Position As Integer

    Public Property RtsEnable As Boolean
    Public Property DtrEnable As Boolean
    Public Property DiscardNull As Boolean
    Public Property ReceivedBytesThreshold As Integer = 1
    Public Property ReadTimeout As Integer = -1
    Public Property WriteTimeout As Integer = -1

    Public Sub New(portName As String, baudRate As Integer)
        Me.PortName = portName
    End Sub

    Public Sub Open()
        Dim device = Devices.Plugged().FirstOrDefault(Function(d) d.ContainsKey("Win32_SerialPort.DeviceID") AndAlso d("Win32_SerialPort.DeviceID") = PortName)
        If device Is Nothing Then Throw New IO.IOException("The port '" & PortName & "' does not exist.")
        Client = New TcpClient("127.0.0.1", CInt(device("TcpPort"))) With {.NoDelay = True, .SendTimeout = Math.Max(WriteTimeout, 0)}
    End Sub

    ''' <summary>
    ''' False once closed, or once the unit has closed the link (readable with nothing to read).
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            If Client Is Nothing Then Return False
            If Position = Count AndAlso Client.Client.Poll(0, SelectMode.SelectRead) AndAlso Client.Available = 0 Then Close()
            Return Client IsNot Nothing
        End Get
    End Property

    Private ReadOnly Property Link As Socket
        Get
            If Client Is Nothing Then Throw New InvalidOperationException("The port is closed.")
            Return Client.Client
        End Get
    End Property

    Public Sub Write(value As String)
        Dim data As Byte() = Text.Encoding.ASCII.GetBytes(value)
        Write(data, 0, data.Length)
    End Sub

    Public Sub Write(data As Byte(), offset As Integer, length As Integer)
        Link.Send(data, offset, length, SocketFlags.None)
    End Sub

    ''' <summary>
    ''' The next byte from the unit; TimeoutException when none comes within ReadTimeout ms.
    ''' </summary>
    Public Function ReadByte() As Integer
        If Position = Count Then
            If Not Link.Poll(If(ReadTimeout < 0, -1, ReadTimeout * 1000), SelectMode.SelectRead) Then Throw New TimeoutException()
            Count = Link.Receive(Buffer)
            Position = 0
            If Count = 0 Then
                Close()
                Throw New IO.IOException("The port is closed.")
            End If
        End If
        Position += 1
        Return Buffer(Position - 1)
    End Function

    Public Sub DiscardInBuffer()
        Position = Count
        While Link.Available > 0
            Link.Receive(Buffer)
        End While
        Count = 0
        Position = 0
    End Sub

    ''' <summary>
    ''' Writes go out at once, so nothing waits to be discarded.
    ''' </summary>
    Public Sub DiscardOutBuffer()
    End Sub

    Public Sub Close()
        If Client IsNot Nothing Then Client.Close()
        Client = Nothing
        Count = 0
        Position = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class
