' Drives a serial-connected device from a background thread: Start launches SearchDevice, which
' finds a matching USB serial port through WMI, opens it, and reads model and revision before
' raising Connected. While connected, SMBxx2_Task polls status every 500 ms and operator text
' every 5 s. On the other cycles it carries out work that public methods such as WriteEepromFull,
' ToggleRelay or changemode have queued by setting flags. Each exchange writes a command byte or
' framed buffer, then reads a fixed number of reply bytes under 5-second timeouts. Results come
' back through events and the SystemStatus, ReadBuffer and Get_Operator members, and the action
' returned by Close stops the loop.
Imports System.Threading
Imports System.IO.Ports
Imports System.Management
Imports System.ComponentModel
Imports myControls
Public Class SMSBxx2
    Private Const MinimumHWVersion As Integer = 3
    Private Const MinimumFWVersion As Integer = 100
    ''' <summary>
    ''' Holds a subset of the WMI Win32_SerialPort properties, plus IsBusy, which
    ''' SearchUsbSerialPort copies from the matching Win32_SerialPortConfiguration row.
    ''' </summary>
    Public Class Win32_SerialPort
        Public Property Availability As UShort
        Public Property Binary As Boolean
        Public Property Caption As String
        Public Property ConfigManagerErrorCode As UInteger
        Public Property ConfigManagerUserConfig As Boolean
        Public Property CreationClassName As String
        Public Property Description As String
        Public Property DeviceID As String
        Public Property Name As String
        Public Property PNPDeviceID As String
        Public Property Status As String
        Public Property StatusInfo As UShort
        Public Property IsBusy As Boolean
    End Class
    ''' <summary>
    ''' Scans every serial port and stops at the first whose PNPDeviceID contains both "04D8" and
    ''' "0057". The test is repeated after the loop because port otherwise holds the last port
    ''' scanned. w32port is only set on True.
    ''' </summary>
    Public Function SearchUsbSerialPort(ByRef w32port As Win32_SerialPort) As Boolean
        ' One instance is reused for every row, so after the loop it holds either the matching
        ' port or the last port enumerated.
        Dim port As New Win32_SerialPort

        Try

            Dim searcher As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_SerialPort")
            For Each obj As ManagementObject In searcher.Get()
                port.Availability = CUShort(obj("Availability"))
                port.Binary = CBool(obj("Binary"))
                port.Caption = CStr(obj("Caption"))
                port.ConfigManagerErrorCode = CUInt(obj("ConfigManagerErrorCode"))
                port.ConfigManagerUserConfig = CBool(obj("ConfigManagerUserConfig"))
                port.CreationClassName = CStr(obj("CreationClassName"))
                port.Description = CStr(obj("Description"))
                port.DeviceID = CStr(obj("DeviceID"))
                port.Name = CStr(obj("Name"))
                port.PNPDeviceID = CStr(obj("PNPDeviceID"))
                port.Status = CStr(obj("Status"))
                port.StatusInfo = CUShort(obj("StatusInfo"))
                If Not port.PNPDeviceID Is Nothing AndAlso port.PNPDeviceID.Contains("04D8") AndAlso port.PNPDeviceID.Contains("0057") Then
                    Exit For
                End If
            Next
            If Not port.PNPDeviceID Is Nothing AndAlso port.PNPDeviceID.Contains("04D8") AndAlso _
                    port.PNPDeviceID.Contains("0057") Then
                ' The configuration class is looked up by Caption equal to the port's DeviceID;
                ' with no matching row IsBusy stays False, and with several the last one wins.
                Dim Wql As String = ("SELECT * FROM Win32_SerialPortConfiguration WHERE Caption = '" + port.DeviceID + "'")
                searcher = New ManagementObjectSearcher("root\CIMV2", Wql)
                For Each obj As ManagementObject In searcher.Get()
                    port.IsBusy = CBool(obj("IsBusy"))
                Next
                w32port = port
                Return True
            Else
                Return False
            End If
        Catch ex As ManagementException
            Return False
        End Try

    End Function
#Region "Events"
    Public Event Connected(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event Disconnected(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised once per byte during an EEPROM read (max 32767) and once per block during an EEPROM
    ''' write (max 360).
    ''' </summary>
    Public Event ProgressChanged(ByVal sender As Object, ByVal e As ProgressEventargs)
    Public Event StatusChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ReadDataComplete(ByVal sender As Object, ByVal e As ReadDataEventargs)
    Public Event DebugReceived(ByVal sender As Object, ByVal e As DebugEventargs)
    ''' <summary>
    ''' Mode byte stored by changemode and sent by SetSystemMode on a later idle cycle of
    ''' SMBxx2_Task.
    ''' </summary>
    Private symode As Byte
#End Region
#Region "Eventargs"
    ''' <summary>
    ''' Carries a progress value with its range, so a listener can scale a bar without knowing which
    ''' transfer is running.
    ''' </summary>
    Public Class ProgressEventargs
        Inherits System.EventArgs
        Public Sub New(ByVal progress As Integer, Optional ByVal maxvalue As Integer = 100, _
                      Optional ByVal minvalue As Integer = 0)
            ProgressValue = progress
            ProgressMax = maxvalue
            ProgressMin = minvalue
        End Sub
        Public Property ProgressValue As Integer
        Public Property ProgressMax As Integer
        Public Property ProgressMin As Integer
    End Class
    Public Class ReadDataEventargs
        Inherits System.EventArgs
        Public Sub New(ByVal databuffer As eeprom)
            EEpromData = databuffer
        End Sub
        Public Property EEpromData As eeprom
    End Class
    Public Class DebugEventargs
        Inherits System.EventArgs
        Public Sub New(ByVal databuffer As String)
            DebugText = databuffer
        End Sub
        Public Property DebugText As String
    End Class
    ''' <summary>
    ''' Decodes the 36-byte reply to status command 16 into typed properties and keeps the raw
    ''' buffer for ToArray.
    ''' </summary>
    Public Class SystemStatusClass
        Private sysdata As Byte()
        Public Function LoadData(ByVal data As Byte()) As Boolean
            ' The raw buffer is stored before decoding, so ToArray returns it even when LoadData
            ' later returns False.
            sysdata = data
            DateTime = New DateTime()
            Try
                ' Byte 3 is not used for the date; a zero or out-of-range month, day or time byte
                ' throws, and the Catch turns that into False with DateTime left at its default.
                DateTime = New DateTime(2000 + data(0), data(1), data(2), data(4), data(5), data(6))
                DigitalInputsStatus = data(7)
                RelaysStatus = data(8)
                SimStatus = data(9)
                ServiceStatus = data(10)
                SignalStatus = data(11)
                AlertStatus = data(12)
                SmsStatus = data(13)
                Ch1_value = ByteConversion.BytesToSignedWord(data(14), data(15))
                Ch2_value = ByteConversion.BytesToSignedWord(data(16), data(17))
                Ch1_precision = data(18)
                Ch2_precision = data(19)
                Using cs As New MeasureUnitCharset
                    Ch1_Symbol = cs.ConvertCharsetValuesToString(data(20), data(21), data(22), data(23), data(24), data(25))
                    Ch2_Symbol = cs.ConvertCharsetValuesToString(data(26), data(27), data(28), data(29), data(30), data(31))
                End Using
                Dim val As Short
                ' The credit word is a signed value in hundredths: -100 becomes the text "Null",
                ' and 1250 becomes "12.5" because val / 100 is a Double division.
                If Short.TryParse(CStr(ByteConversion.BytesToSignedWord(data(32), data(33))), val) Then
                    If val = -100 Then
                        Credit = "Null"
                    Else
                        Credit = (val / 100).ToString()
                    End If
                Else
                    Return False
                End If
                ' Any nonzero byte 34 turns on debug polling in SMBxx2_Task, which then fetches a
                ' debug string after each status read.
                DebugFull = data(34) <> 0
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Property DateTime As DateTime
        Public Property DigitalInputsStatus As Byte
        Public Property RelaysStatus As Byte
        Public Property SimStatus As Byte
        Public Property ServiceStatus As Byte
        Public Property SignalStatus As Byte
        Public Property AlertStatus As Byte
        Public Property SmsStatus As Byte
        Public Property Ch1_value As Short
        Public Property Ch2_value As Short
        Public Property Ch1_precision As Byte
        Public Property Ch2_precision As Byte
        Public Property Ch1_Symbol As String
        Public Property Ch2_Symbol As String
        Public Property Credit As String
        Public Property DebugFull As Boolean
        Public Function ToArray() As Byte()
            Return sysdata
        End Function
    End Class
#End Region

#Region "Variables"
    ''' <summary>
    ''' Thread running SearchDevice; Close polls its ThreadState, so Start must have run before the
    ''' action returned by Close is invoked.
    ''' </summary>
    Private SearchThread As Thread
    ''' <summary>
    ''' Loop-exit flag for SearchDevice, set only by the action returned from Close.
    ''' </summary>
    Private CloseApp As Boolean = False
    Private SerialPort As SerialPort
    ''' <summary>
    ''' These request flags are set by the public methods and cleared by SMBxx2_Task on the search
    ''' thread once it takes up the request.
    ''' </summary>
    Dim Relay_ID As Byte
    Dim UpdateRTCFlag As Boolean
    Dim ReadEepromFlag As Boolean
    Dim WriteEepromFlag As Boolean
    Dim WriteRelayFlag As Boolean
    Dim Calch1flag As Boolean
    Dim Calch2flag As Boolean
    Dim Sysflag As Boolean
    Dim _SystemStatus As SystemStatusClass
    Dim _WriteBuffer As eeprom
    Dim _ReadBuffer As eeprom
    ''' <summary>
    ''' Stays NONE until ReadDeviceModel succeeds on a newly opened port.
    ''' </summary>
    Dim _DeviceModel As Models = Models.NONE
    Dim _Revision As Integer
    Dim _HWVersion As Integer
    Dim _Get_Operator As String
    ''' <summary>
    ''' Both stopwatches are created lazily on the first task cycle; TimerStatus paces the 500 ms
    ''' status poll and TimerOperator the 5 s operator poll.
    ''' </summary>
    Dim TimerStatus As Stopwatch
    Dim TimerOperator As Stopwatch

#End Region

#Region "Public Enums"
    Public Enum Models
        NONE = -1
        SMSB242
        SMSB482
    End Enum
#End Region
#Region "Properties"
    Public ReadOnly Property SystemStatus As SystemStatusClass
        Get
            Return _SystemStatus
        End Get
    End Property
    Public Property WriteBuffer As eeprom
        Get
            Return _WriteBuffer
        End Get
        Set(ByVal value As eeprom)
            _WriteBuffer = value
        End Set
    End Property

    Public Property ReadBuffer As eeprom
        Get
            Return _ReadBuffer
        End Get
        Set(ByVal value As eeprom)
            _ReadBuffer = value
        End Set
    End Property

    Public Property DeviceModel As Models
        Get
            Return _DeviceModel
        End Get
        Set(ByVal value As Models)
            _DeviceModel = value
        End Set
    End Property
    Public Property Revision As Integer
        Get
            Return _Revision
        End Get
        Set(ByVal value As Integer)
            _Revision = value
        End Set
    End Property
    Public Property HWVersion As Integer
        Get
            Return _HWVersion
        End Get
        Set(ByVal value As Integer)
            _HWVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the 20-byte ASCII reply to the "!" command; SearchDevice clears it to an empty string
    ''' on disconnect.
    ''' </summary>
    Public Property Get_Operator() As String
        Get
            Return _Get_Operator
        End Get
        Set(ByVal value As String)
            _Get_Operator = value
        End Set
    End Property

#End Region
#Region "Search Device"

    ''' <summary>
    ''' Runs on SearchThread until CloseApp is set, switching between searching for a port and
    ''' servicing the open one.
    ''' </summary>
    Private Sub SearchDevice()
        While CloseApp = False
            If SerialPort Is Nothing Then
                ' With no port, each pass waits 1.5 s and raises Disconnected again before
                ' scanning, so listeners see repeated Disconnected events while nothing is
                ' attached.
                Call Thread.Sleep(1500)
                Utility.Raise(DisconnectedEvent, Me, New EventArgs)
                Dim comport As Win32_SerialPort = Nothing
                If SearchUsbSerialPort(comport) Then
                    WriteLog("Port found:" & comport.DeviceID)
                    ' A port another process holds open is skipped and searched for again on the
                    ' next pass.
                    If Not comport.IsBusy Then
                        ' 9600 baud with 5-second read and write timeouts; every ReadByte in the
                        ' helpers throws TimeoutException if the device goes quiet that long.
                        SerialPort = New SerialPort(comport.DeviceID, 9600) With {
                       .RtsEnable = True, .DtrEnable = True, .DiscardNull = False, .ReadTimeout = 5000, .WriteTimeout = 5000, _
                        .ReceivedBytesThreshold = 64}
                        Try
                            SerialPort.Open()
                            ' Clearing both buffers keeps stale bytes from shifting the
                            ' fixed-length replies that every helper expects.
                            SerialPort.DiscardInBuffer()
                            SerialPort.DiscardOutBuffer()
                            ' Both identification queries must answer before Connected is raised;
                            ' a failure drops the port and Continue While restarts the search.
                            If Not ReadDeviceModel() Then
                                SerialPort.Close()
                                SerialPort.Dispose()
                                SerialPort = Nothing
                                Continue While
                            End If
                            If Not ReadRevision() Then
                                SerialPort.Close()
                                SerialPort.Dispose()
                                SerialPort = Nothing
                                Continue While
                            End If
                            Utility.Raise(ConnectedEvent, Me, New EventArgs())
                        Catch ex As Exception
                            SerialPort = Nothing
                        End Try
                    End If
                End If
            Else
                ' SMBxx2_Task returns False only when the port is missing or closed; the port is
                ' then released and the operator text and status are reset so listeners don't see
                ' stale values.
                If SMBxx2_Task() = False Then
                    Utility.Raise(DisconnectedEvent, Me, New EventArgs())
                    If Not SerialPort Is Nothing Then
                        SerialPort.Close()
                    End If
                    If Not SerialPort Is Nothing Then
                        SerialPort.Dispose()
                    End If
                    SerialPort = Nothing
                    _Get_Operator = ""
                    _SystemStatus = New SystemStatusClass
                End If

            End If
            Call Thread.Sleep(100)
        End While
    End Sub
    ''' <summary>
    ''' Does at most one kind of work per call, by priority: status poll (with any pending EEPROM
    ''' read), operator poll, clock update, then the remaining queued requests.
    ''' </summary>
    Private Function SMBxx2_Task() As Boolean
        If TimerStatus Is Nothing Then
            TimerStatus = New Stopwatch()
            TimerStatus.Start()
        End If
        If TimerOperator Is Nothing Then
            TimerOperator = New Stopwatch()
            TimerOperator.Start()
        End If
        If SerialPort Is Nothing Then
            Return False
        ElseIf SerialPort.IsOpen = False Then
            Return False
        ElseIf TimerStatus.ElapsedMilliseconds >= 500 Then
            If ReadSystemStatus() Then
                Utility.Raise(StatusChangedEvent, Me, New EventArgs())
                If SystemStatus.DebugFull Then
                    Dim temp As String = ReadDebugString()
                    If temp <> "" Then
                        Utility.Raise(DebugReceivedEvent, Me, New DebugEventargs(temp))
                    End If
                End If
            End If
            If ReadEepromFlag Then
                ReadEepromFlag = False
                If ReadFullEeprom() Then
                    Utility.Raise(ReadDataCompleteEvent, Me, New ReadDataEventargs(ReadBuffer))
                End If
            End If
            ' Reset and Start restart the 500 ms interval from the end of this work, not from its
            ' beginning, so a long EEPROM read delays the next poll.
            TimerStatus.Reset()
            TimerStatus.Start()
            Return True
        ElseIf TimerOperator.ElapsedMilliseconds >= 5000 AndAlso ReadOperator() = True Then
            Utility.Raise(StatusChangedEvent, Me, New EventArgs())
            TimerOperator.Reset()
            TimerOperator.Start()
            Return True
        ElseIf UpdateRTCFlag = True Then
            ' The flag is cleared only after the device confirms, so a failed clock write is
            ' retried on each later idle cycle.
            If WriteSystemClock() Then
                UpdateRTCFlag = False
            End If
            Return True
        Else
            ' The flag is cleared before writing, so a failed write is not retried; on success the
            ' settings are applied and ReadEepromFlag queues a read-back of the written contents.
            If WriteEepromFlag = True Then
                WriteEepromFlag = False
                If WriteFullEeprom(True) Then
                    Call Thread.Sleep(500)
                    If WriteApply() Then
                        Call Thread.Sleep(500)
                        ReadEepromFlag = True
                        Return True
                    End If
                End If
            End If
            ' The relay command gets no reply, so the flag is cleared and the request treated as
            ' done whatever happens.
            If WriteRelayFlag = True Then
                WriteRelayFlag = False
                WriteRelayToggle(Relay_ID)
            End If
            ' A calibration flag stays set until the device answers nonzero, so a zero reply
            ' repeats the request on the next idle cycle.
            If Calch1flag AndAlso CalibrationCH1() Then
                Calch1flag = False
                Return True
            ElseIf Calch2flag AndAlso CalibrationCH2() Then
                Calch2flag = False
                Return True
            End If
            If Sysflag = True Then
                Sysflag = False
                SetSystemMode(symode)
            End If
            Return True
        End If

    End Function
#End Region

#Region "Private and Functions"
    ''' <summary>
    ''' Each message goes to DebugReceived listeners and is appended as given to log.txt in the
    ''' working directory; file errors are ignored so logging never breaks the loop.
    ''' </summary>
    Private Sub WriteLog(ByVal txt As String)
        Utility.Raise(DebugReceivedEvent, Me, New DebugEventargs(txt))
        Try
            My.Computer.FileSystem.WriteAllText("log.txt", txt, True)
        Catch ex As Exception

        End Try
    End Sub
    Private Function ReadSystemStatus() As Boolean
        Try
            If SerialPort.IsOpen = False Then
                Return False
            End If
            ' Command 16 answers with exactly 36 bytes, which LoadData decodes into the shared
            ' SystemStatus instance.
            SerialPort.Write(Chr(16))
            Dim bytedata As Byte() = New Byte(35) {}
            For i As Integer = 0 To 35
                bytedata(i) = CByte(SerialPort.ReadByte)
            Next
            ' The same instance is reloaded on each poll, so readers of SystemStatus see its
            ' fields change in place.
            If _SystemStatus Is Nothing Then
                _SystemStatus = New SystemStatusClass()
            End If
            If _SystemStatus.LoadData(bytedata) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function ReadOperator() As Boolean
        Try
            If SerialPort.IsOpen = False Then
                Return False
            End If
            SerialPort.Write("!")
            Dim bytemsgcurr As Byte() = New Byte(19) {}
            For i As Integer = 0 To 19
                bytemsgcurr(i) = CByte(SerialPort.ReadByte)
            Next
            _Get_Operator = ByteConversion.BytesToAscii(bytemsgcurr)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function ReadDebugString() As String
        Try
            ' A space requests 64 bytes of ASCII text; an empty return, also used for any error,
            ' makes the caller skip the DebugReceived event.
            SerialPort.Write(" ")
            Dim bytedata As Byte() = New Byte(63) {}
            For i As Integer = 0 To 63
                bytedata(i) = CByte(SerialPort.ReadByte)
            Next
            Return ByteConversion.BytesToAscii(bytedata)
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Private Function ReadFullEeprom() As Boolean
        Try
            ' Command 20 streams 32768 bytes; a timeout on any byte drops the whole read and keeps
            ' ReadBuffer unchanged.
            Dim eeprombuffer As Byte() = New Byte(32767) {}
            SerialPort.Write(Chr(20))
            For i As Integer = 0 To 32767
                eeprombuffer(i) = CByte(SerialPort.ReadByte)
                Utility.Raise(ProgressChangedEvent, Me, New ProgressEventargs(i, 32767, 0))
            Next
            If ReadBuffer Is Nothing Then
                ReadBuffer = New eeprom
            End If
            ' ReadBuffer is reused when it exists, so a listener keeping the object from
            ' ReadDataComplete sees its bytes replaced on the next read.
            ReadBuffer.bytes = eeprombuffer
            Return True
        Catch ex As Exception
            WriteLog("Serial port reading error!")
            Return False
        End Try
    End Function
    Private Function WriteSystemClock() As Boolean
        Try
            Dim buff As Byte() = New Byte(63) {}
            ' Frame: command 17, two-digit year, month, day, weekday, hour, minute, second; e.g.
            ' Sunday 5 May 2024 14:30:00 gives 17, 24, 5, 5, 7, 14, 30, 0.
            Dim SystemClock As DateTime = Now()
            buff(0) = 17
            buff(1) = CByte(SystemClock.Year - 2000)
            buff(2) = CByte(SystemClock.Month)
            buff(3) = CByte(SystemClock.Day)
            ' DayOfWeek numbers Sunday as 0, so it is sent as 7 and Monday to Saturday keep 1 to
            ' 6.
            If SystemClock.DayOfWeek = DayOfWeek.Sunday Then
                buff(4) = 7
            Else
                buff(4) = CByte(SystemClock.DayOfWeek)
            End If
            buff(5) = CByte(SystemClock.Hour)
            buff(6) = CByte(SystemClock.Minute)
            buff(7) = CByte(SystemClock.Second)
            ' Only the first 10 bytes go out, so bytes 8 and 9 are always zero; a reply of 1
            ' counts as confirmation.
            SerialPort.Write(buff, 0, 10)
            If SerialPort.ReadByte = 1 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Command 22 expects a reply of 1; SMBxx2_Task sends it after a full EEPROM write so the
    ''' device takes up the new contents.
    ''' </summary>
    Public Function WriteApply() As Boolean
        Try
            SerialPort.Write(Chr(22))
            If SerialPort.ReadByte = 1 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function CalibrationCH1() As Boolean
        Try
            SerialPort.Write(Chr(25))
            ' MsgBox is modal on the search thread, so polling pauses until the user dismisses it.
            If SerialPort.ReadByte <> 0 Then
                MsgBox("AN1 is calibrated!", vbInformation, "Calibrate AN1")
                Return True
            End If
        Catch ex As Exception
            ' A timeout here releases the port, so the next SMBxx2_Task call returns False and
            ' SearchDevice goes back to searching.
            If SerialPort IsNot Nothing Then
                SerialPort.Close()
                SerialPort.Dispose()
                SerialPort = Nothing
            End If
        End Try
        Return False
    End Function
    Private Function CalibrationCH2() As Boolean
        Try
            SerialPort.Write(Chr(26))
            If SerialPort.ReadByte <> 0 Then
                MsgBox("AN2 is calibrated!", vbInformation, "Calibrate AN2")
                Return True
            End If
        Catch ex As Exception
            If SerialPort IsNot Nothing Then
                SerialPort.Close()
                SerialPort.Dispose()
                SerialPort = Nothing
            End If
        End Try
        Return False
    End Function
    Private Function SetSystemMode(ByVal b As Byte) As Boolean
        Try
            ' Frame is command 27, the constant 35, then the mode byte; any nonzero reply counts
            ' as success.
            Dim bytedata(3) As Byte
            bytedata(0) = 27
            bytedata(1) = 35
            bytedata(2) = b
            SerialPort.Write(bytedata, 0, 3)
            If SerialPort.ReadByte <> 0 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Public Function ReadDeviceModel() As Boolean
        Try
            ' Tab (byte 9) asks for one model byte, cast straight to Models: 0 gives SMSB242, 1
            ' gives SMSB482, and other values pass through as unnamed enum values.
            SerialPort.Write(vbTab)
            Dim model As Byte = CByte(SerialPort.ReadByte)
            DeviceModel = CType(model, Models)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function ReadRevision() As Boolean
        Try
            SerialPort.Write(Chr(8))
            Dim HW As Byte = CByte(SerialPort.ReadByte)
            Dim fwm As Byte = CByte(SerialPort.ReadByte)
            Dim fwl As Byte = CByte(SerialPort.ReadByte)
            HWVersion = HW
            ' The low firmware byte is read through its hex digits as a decimal number: major 1
            ' and low byte &H23 give 100 + 23 = 123; a low byte whose hex form has a letter cannot
            ' convert and the Catch returns False.
            Revision = CInt(CDbl(fwm * 100) + CDbl(Hex(fwl)))
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Blocks 1 to 360 are sent in order, 10 ms apart; each block gets up to three attempts, and a
    ''' third failure ends the write and returns False.
    ''' </summary>
    Private Function WriteFullEeprom(Optional ByVal full As Boolean = False) As Boolean
        Dim retry As Integer = 0
        For i As Integer = 1 To 360
            Call Thread.Sleep(10)
            retry = 0
            ' The device address for block i is i times eeprom.BlockSize, and the data comes from
            ' block i of WriteBuffer.
            While WriteEeprom(CUShort(i * eeprom.BlockSize), WriteBuffer(i)) = False
                retry += 1
                If retry = 3 Then
                    Return False
                End If
            End While
            Utility.Raise(ProgressChangedEvent, Me, New ProgressEventargs(i, 360, 0))
        Next
        Return True
    End Function
    Private Function WriteEeprom(ByVal address As UShort, ByVal data As Byte()) As Boolean
        Try
            Dim buff As Byte() = New Byte(63) {}
            ' 64-byte frame: command 21, 60 data bytes, address high and low bytes, then &H4.
            buff(0) = 21
            For i As Integer = 0 To 59
                buff(i + 1) = data(i)
            Next
            buff(61) = ByteConversion.HighByte(address)
            buff(62) = ByteConversion.LowByte(address)
            buff(63) = &H4
            SerialPort.Write(buff, 0, 64)
            Dim result As Byte = CByte(SerialPort.ReadByte)
            Dim addh As Byte = CByte(SerialPort.ReadByte)
            Dim addL As Byte = CByte(SerialPort.ReadByte)
            ' The device must reply 1 and echo the same address, so an answer meant for another
            ' block counts as a failure and is retried.
            If result = 1 AndAlso addh = ByteConversion.HighByte(address) AndAlso addL = ByteConversion.LowByte(address) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Public Function Bootloader() As Boolean
        Try
            ' Command 23 is sent without waiting for a reply; True only means the write did not
            ' throw.
            SerialPort.Write(Chr(23))
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function WriteRelayToggle(ByVal id As Byte) As Boolean
        Try
            Dim bytedata(63) As Byte
            ' Command 18, relay id, constant &H23; only these three bytes of the buffer are sent
            ' and no reply is read.
            bytedata(0) = 18
            bytedata(1) = id
            bytedata(2) = &H23
            SerialPort.Write(bytedata, 0, 3)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
#End Region
#Region "Public subs"
    ''' <summary>
    ''' The returned action must be invoked for shutdown to happen; it blocks until SearchThread
    ''' stops, then waits 2 s more before closing the port.
    ''' </summary>
    Public Function Close() As System.Action
        Return New System.Action(Sub()
                                     Do Until SearchThread.ThreadState = ThreadState.Stopped Or SearchThread.ThreadState = ThreadState.Aborted
                                         ' SearchDevice checks CloseApp only between passes, so a
                                         ' long EEPROM transfer or a pending MsgBox delays the
                                         ' stop.
                                         CloseApp = True
                                         System.Threading.Thread.Sleep(500)
                                     Loop
                                     System.Threading.Thread.Sleep(2000)
                                     If Not SerialPort Is Nothing Then
                                         SerialPort.Close()
                                         SerialPort = Nothing
                                     End If
                                     Utility.Raise(DisconnectedEvent, Me, New EventArgs)
                                     Return
                                 End Sub)
    End Function
    Public Sub Start()
        SearchThread = New System.Threading.Thread(AddressOf SearchDevice)
        SearchThread.Name = "SearchThread"
        SearchThread.Start()
    End Sub

    ''' <summary>
    ''' These public methods only set flags; the work happens later on the search thread, and
    ''' results come back through events or state.
    ''' </summary>
    Public Sub UpdateSystemClock()
        UpdateRTCFlag = True
    End Sub
    Public Sub ReadEepromFull()
        ReadEepromFlag = True
    End Sub
    Public Sub WriteEepromFull()
        WriteEepromFlag = True
    End Sub
    Public Sub FactoryReset()
        Dim Rstbuff As New eeprom
        Rstbuff.bytes = My.Resources.FactoryFile
        WriteBuffer = Rstbuff
        ' A factory reset replaces WriteBuffer with the FactoryFile resource and queues the same
        ' write, apply and read-back sequence as WriteEepromFull.
        WriteEepromFlag = True
    End Sub
    Public Sub ToggleRelay(ByVal id As Byte)
        ' Only ids 1 to 4 replace Relay_ID; any other id leaves the previous id in place, and that
        ' relay is toggled again.
        Select Case id
            Case 1
                Relay_ID = 1
            Case 2
                Relay_ID = 2
            Case 3
                Relay_ID = 3
            Case 4
                Relay_ID = 4
        End Select
        WriteRelayFlag = True
    End Sub
    Public Sub calibratech1()
        Calch1flag = True
    End Sub
    Public Sub calibratech2()
        Calch2flag = True
    End Sub
    Public Sub changemode(ByVal b As Byte)

        symode = b
        Sysflag = True
    End Sub
#End Region
End Class
