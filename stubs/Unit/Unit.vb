' Stand-in for the SMSB242-V3 / SMSB482-V3 unit (a device, see README.md). It speaks the unit's
' serial protocol, as src/SMSBxx2.vb sends and reads it, over TCP on 127.0.0.1 (a port the system
' picks), one client at a time. It keeps a 32768-byte EEPROM (the factory image at start) and
' builds each status reply from its own state, which commands on standard input change ("help").
' While plugged it announces itself in the devices folder (../Devices.vb) as the USB serial port
' COM7; after the bootloader command, as the HID bootloader until the flasher has written both
' firmware parts. Options: --model 242|482, --hardware N, --revision NNN (202 is firmware 2.02).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Unit
    Private Const Port As String = "COM7"
    Private ReadOnly Lock As New Object
    Private ReadOnly DeviceFile As String = IO.Path.Combine(Devices.Folder, "unit.dev")
    Private ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")
    ' The bytes that follow each command byte.
    Private ReadOnly ArgLength As New Dictionary(Of Integer, Integer) From {{17, 9}, {21, 63}, {18, 2}, {27, 2}}
    Private Model As Byte = 1, Hardware As Byte = 3, FwMajor As Byte = 2, FwMinor As Byte = &H2
    Private Eeprom(32767) As Byte
    ' The unit's clock runs from 01/01/2000 00:00:00 until it is set.
    Private ClockOffset As TimeSpan = New DateTime(2000, 1, 1) - Now
    Private Inputs, Relays As Byte
    Private ReadOnly Flags As New Dictionary(Of String, Byte) From {{"sim", 1}, {"service", 1}, {"signal", 18}, {"alert", 0}, {"sms", 0}}
    Private ReadOnly AnValue As Short() = {235, 1234}, AnPrecision As Byte() = {1, 2}, AnSymbol As String() = {"°C", "bar"}
    ' Credit in hundredths; -100 is no credit.
    Private Credit As Short = 1250
    Private OperatorName As String = "Carrier"
    Private ReadOnly DebugLines As New Queue(Of String)
    Private Listener As TcpListener, Client As TcpClient
    ' 0: a serial unit; 1 or 2: the bootloader waiting for firmware part 1 or 2.
    Private Part As Integer

    Sub Main(args As String())
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--model" : Model = If(args(i + 1) = "242", 0, 1)
                Case "--hardware" : Hardware = CByte(args(i + 1))
                Case "--revision" : FwMajor = CByte(CInt(args(i + 1)) \ 100) : FwMinor = Convert.ToByte((CInt(args(i + 1)) Mod 100).ToString("00"), 16)
            End Select
        Next
        Using factory = GetType(Unit).Assembly.GetManifestResourceStream("FactoryFile.bin")
            factory.Read(Eeprom, 0, Eeprom.Length)
        End Using
        AddHandler Console.CancelKeyPress, Sub() Quit()
        Say(String.Format("SMSB{0}-V3 stand-in, hardware {1}, firmware {2}.{3:X2}", If(Model = 0, "242", "482"), Hardware, FwMajor, FwMinor))
        Plug(0)
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then
                Say("standard input closed; running until stopped")
                Thread.Sleep(Timeout.Infinite)
            End If
            Try
                Command(line.Trim())
            Catch ex As Exception
                Say("? " & line & " (help lists the commands)")
            End Try
        Loop
    End Sub

    Private Sub Say(line As String)
        Console.WriteLine(line)
        Console.Out.Flush()
    End Sub

    Private Sub Quit()
        Unplug()
        Environment.Exit(0)
    End Sub

    Private Sub Command(line As String)
        Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim rest As String = If(words.Length > 1, line.Substring(line.IndexOf(" "c) + 1).Trim(), "")
        SyncLock Lock
            Select Case words(0).ToLowerInvariant()
                Case "input"
                    Dim bit As Byte = CByte(1 << (CInt(words(1)) - 1))
                    Inputs = If(words(2) = "on", Inputs Or bit, Inputs And Not bit)
                Case "an1", "an2"
                    Dim ch As Integer = If(words(0) = "an1", 0, 1)
                    AnValue(ch) = CShort(words(1))
                    If words.Length > 2 Then AnPrecision(ch) = CByte(words(2))
                    If words.Length > 3 Then AnSymbol(ch) = words(3)
                Case "sim", "service", "signal", "alert", "sms"
                    Flags(words(0)) = CByte(words(1))
                Case "credit" : Credit = If(words(1) = "none", -100S, CShort(words(1)))
                Case "operator" : OperatorName = rest
                Case "debug" : DebugLines.Enqueue(rest)
                Case "block"
                    Dim block As Integer = CInt(words(1))
                    Say(BitConverter.ToString(Eeprom, block * 64, 64).Replace("-", " ") & "  " & Latin1.GetString(Eeprom, block * 64, 64).Replace(vbNullChar, "."))
                    Return
                Case "plug" : Plug(0) : Return
                Case "unplug" : Unplug() : Return
                Case "quit" : Quit()
                Case "help"
                    Say("input N on|off; an1|an2 VALUE [PRECISION [UNIT]]; signal|sim|service|alert|sms N; credit HUNDREDTHS|none; " &
                        "operator NAME; debug TEXT; block N (shows an EEPROM block); plug; unplug; quit")
                    Return
                Case Else : Throw New ArgumentException(line)
            End Select
            Say("ok: " & line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Plugs in as the serial unit (part 0) or as the bootloader waiting for that firmware part.
    ''' </summary>
    Private Sub Plug(newPart As Integer)
        SyncLock Lock
            Unplug()
            Part = newPart
            Listener = New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Announce(False)
            Dim serving As TcpListener = Listener
            Dim t As New Thread(Sub() Serve(serving)) With {.IsBackground = True}
            t.Start()
            Say(If(Part = 0, "plugged as " & Port, "plugged as the bootloader, waiting for P" & Part))
        End SyncLock
    End Sub

    Private Sub Unplug()
        SyncLock Lock
            If Listener Is Nothing Then Return
            IO.File.Delete(DeviceFile)
            Listener.Stop()
            If Client IsNot Nothing Then Client.Close()
            Listener = Nothing
            Client = Nothing
            Say("unplugged")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the device file: the WMI objects the program's searches read, and the TCP port.
    ''' </summary>
    Private Sub Announce(busy As Boolean)
        Dim lines As String()
        If Part = 0 Then
            lines = {"Win32_SerialPort.DeviceID=" & Port, "Win32_SerialPort.PNPDeviceID=USB\VID_04D8&PID_0057\SMSB" & If(Model = 0, "242", "482"),
                     "Win32_SerialPort.Caption=USB Serial Device (" & Port & ")", "Win32_SerialPort.Name=USB Serial Device (" & Port & ")",
                     "Win32_SerialPort.Description=USB Serial Device", "Win32_SerialPort.Availability=3", "Win32_SerialPort.Binary=True",
                     "Win32_SerialPort.CreationClassName=Win32_SerialPort", "Win32_SerialPort.Status=OK",
                     "Win32_SerialPortConfiguration.Caption=" & Port, "Win32_SerialPortConfiguration.IsBusy=" & busy}
        Else
            Dim id As String = "USB\VID_04D8&PID_F07A\B482"
            lines = {"Win32_PnPEntity.PNPClass=HIDClass", "Win32_PnPEntity.PNPDeviceID=" & id, "Win32_PnPEntity.Name=USB Input Device",
                     "Win32_PnPDeviceProperty.KeyName=DEVPKEY_Device_BusReportedDeviceDesc", "Win32_PnPDeviceProperty.DeviceID=" & id,
                     "Win32_PnPDeviceProperty.Data=P" & Part & "#B482"}
        End If
        IO.Directory.CreateDirectory(Devices.Folder)
        ' Written aside and moved in, so that a reader never sees half a file.
        IO.File.WriteAllLines(DeviceFile & ".new", lines.Concat({"TcpPort=" & CType(Listener.LocalEndpoint, IPEndPoint).Port}))
        IO.File.Delete(DeviceFile)
        IO.File.Move(DeviceFile & ".new", DeviceFile)
    End Sub

    Private Sub Serve(serving As TcpListener)
        Do
            Dim accepted As TcpClient
            Try
                accepted = serving.AcceptTcpClient()
            Catch ex As SocketException
                Return
            End Try
            SyncLock Lock
                If serving IsNot Listener Then accepted.Close() : Return
                Client = accepted
                If Part = 0 Then Announce(True)
            End SyncLock
            Try
                If Part = 0 Then SerialSession(accepted.GetStream()) Else BootSession(accepted.GetStream())
            Catch ex As Exception
            End Try
            accepted.Close()
            SyncLock Lock
                If serving IsNot Listener Then Return
                Client = Nothing
                If Part = 0 Then Announce(False)
            End SyncLock
        Loop
    End Sub

    Private Function ReadBytes(s As IO.Stream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        For i As Integer = 0 To count - 1
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Throw New IO.EndOfStreamException()
            data(i) = CByte(b)
        Next
        Return data
    End Function

    ''' <summary>
    ''' One command byte, its argument bytes, then the reply, until the client goes.
    ''' </summary>
    Private Sub SerialSession(s As NetworkStream)
        Do
            Dim cmd As Integer = s.ReadByte()
            If cmd < 0 Then Return
            Dim arg As Byte() = ReadBytes(s, If(ArgLength.ContainsKey(cmd), ArgLength(cmd), 0))
            Dim reply As Byte() = Nothing
            SyncLock Lock
                Select Case cmd
                    Case 9 : reply = {Model}
                    Case 8 : reply = {Hardware, FwMajor, FwMinor}
                    Case 16 : reply = Status()
                    Case 33 : reply = Field(OperatorName, 20)
                    Case 32 : reply = Field(If(DebugLines.Count > 0, DebugLines.Dequeue(), ""), 64)
                    Case 20 : reply = Eeprom : Say("EEPROM read")
                    Case 17
                        Try
                            ClockOffset = New DateTime(2000 + arg(0), arg(1), arg(2), arg(4), arg(5), arg(6)) - Now
                            reply = {1}
                            Say("clock set " & (Now + ClockOffset).ToString("dd/MM/yyyy HH:mm:ss"))
                        Catch ex As ArgumentException
                            reply = {0}
                            Say("clock refused")
                        End Try
                    Case 21
                        Dim address As Integer = arg(60) * 256 + arg(61)
                        Dim fits As Boolean = address + 60 <= Eeprom.Length
                        If fits Then Array.Copy(arg, 0, Eeprom, address, 60)
                        reply = {If(fits, 1, 0), arg(60), arg(61)}
                        Say(String.Format("block 0x{0:X4} {1}", address, If(fits, "written", "refused")))
                    Case 22 : reply = {1} : Say("settings applied")
                    Case 18
                        If arg(0) >= 1 AndAlso arg(0) <= If(Model = 0, 2, 4) Then
                            Relays = Relays Xor CByte(1 << (arg(0) - 1))
                            Say(String.Format("relay {0} {1}", arg(0), If((Relays >> (arg(0) - 1) And 1) = 1, "on", "off")))
                        Else
                            Say("relay " & arg(0) & ": no such relay")
                        End If
                    Case 25, 26 : reply = {1} : Say("AN" & (cmd - 24) & " calibrated")
                    Case 27 : reply = {1} : Say("system mode " & arg(1))
                    Case 23
                        Say("bootloader")
                        Plug(1)
                        Return
                    Case Else : Say("unknown command byte " & cmd)
                End Select
            End SyncLock
            If reply IsNot Nothing Then s.Write(reply, 0, reply.Length)
        Loop
    End Sub

    ''' <summary>
    ''' The 36-byte status reply: year - 2000, month, day, day of week (Monday 1 to Sunday 7),
    ''' hour, minute, second, inputs, relays, SIM, service, signal, alert, SMS, AN1 and AN2 (words,
    ''' high byte first), their precisions, their unit symbols (6 Latin-1 characters each), credit
    ''' (word), debug flag, a spare byte.
    ''' </summary>
    Private Function Status() As Byte()
        Dim t As DateTime = Now + ClockOffset
        Dim s As New List(Of Byte) From {CByte(t.Year - 2000), CByte(t.Month), CByte(t.Day), CByte(If(t.DayOfWeek = DayOfWeek.Sunday, 7, CInt(t.DayOfWeek))),
                                         CByte(t.Hour), CByte(t.Minute), CByte(t.Second), Inputs, Relays}
        s.AddRange({Flags("sim"), Flags("service"), Flags("signal"), Flags("alert"), Flags("sms")})
        s.AddRange(Word(AnValue(0)).Concat(Word(AnValue(1))))
        s.AddRange(AnPrecision)
        For Each symbol As String In AnSymbol
            s.AddRange(Latin1.GetBytes(symbol.PadRight(6, vbNullChar).Substring(0, 6)))
        Next
        s.AddRange(Word(Credit))
        s.AddRange({CByte(If(DebugLines.Count > 0, 1, 0)), 0})
        Return s.ToArray()
    End Function

    Private Function Word(value As Short) As Byte()
        Return {CByte((value >> 8) And &HFF), CByte(value And &HFF)}
    End Function

    Private Function Field(value As String, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(value)
        Array.Copy(bytes, data, Math.Min(bytes.Length, length))
        Return data
    End Function

    ''' <summary>
    ''' Takes one firmware part: every byte until the flasher shuts its side, then 1 if it is Intel
    ''' HEX, 0 if not. A data record of two bytes at address 0 is the firmware's major and minor.
    ''' </summary>
    Private Sub BootSession(s As NetworkStream)
        Dim hex As New IO.MemoryStream
        s.CopyTo(hex)
        Dim parsed As List(Of Byte()) = ParseHex(Text.Encoding.ASCII.GetString(hex.ToArray()))
        SyncLock Lock
            If parsed Is Nothing Then
                s.WriteByte(0)
                Say("P" & Part & " refused: not Intel HEX")
                Return
            End If
            For Each data As Byte() In parsed.Where(Function(d) d(0) = 2 AndAlso d(1) = 0 AndAlso d(2) = 0 AndAlso d(3) = 0)
                FwMajor = data(4)
                FwMinor = data(5)
            Next
            s.WriteByte(1)
            Say(String.Format("P{0} written, firmware {1}.{2:X2}", Part, FwMajor, FwMinor))
            Plug(If(Part = 1, 2, 0))
        End SyncLock
    End Sub
End Module
