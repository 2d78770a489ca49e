Imports System.Net
Imports System.Net.Sockets
Imports Link = SMSBxx2.SMSBxx2

''' <summary>
''' Each device job against the unit stand-in (stubs/Unit, its own process), through the program's
''' SMSBxx2 link or its main form; then the rules those jobs rest on.
''' </summary>
Public Class DeviceTests

    ''' <summary>
    ''' The unit stand-in: commands go to its standard input, the lines it prints are kept.
    ''' </summary>
    Private Class UnitStandIn
        Implements IDisposable
        ''' <summary>
        ''' The process running stubs/Unit; its standard input and output are redirected, so it
        ''' takes commands and reports events as text lines.
        ''' </summary>
        Private ReadOnly Unit As Diagnostics.Process
        ''' <summary>
        ''' Every line the unit process has printed, in order. It is filled on the output-reading
        ''' thread and read by the test thread, so each access holds a lock on the list.
        ''' </summary>
        Private ReadOnly Lines As New List(Of String)

        Sub New(ParamArray args As String())
            ' The path climbs four folders from the test binary folder to the repository root,
            ' then goes into stubs/Unit/bin. The arguments are joined with spaces, so each one
            ' must be free of spaces.
            Dim exe = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Unit", "bin", "Unit.exe"))
            Unit = New Diagnostics.Process With {.StartInfo = New ProcessStartInfo(exe, String.Join(" ", args)) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
            ' Output arrives on a separate thread. Data is Nothing once the stream ends, and that
            ' end marker is not kept.
            AddHandler Unit.OutputDataReceived, Sub(sender, e)
                                                    SyncLock Lines
                                                        If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                    End SyncLock
                                                End Sub
            Unit.Start()
            ' Reading has to start right after Start, or nothing is added to Lines.
            Unit.BeginOutputReadLine()
            ' The constructor fails the test unless the unit prints a line starting with "plugged
            ' as COM7" within the default 10 s. Every test therefore begins with the unit already
            ' plugged in.
            Assert.True(WaitFor("plugged as COM7"))
        End Sub

        Sub Send(command As String)
            Unit.StandardInput.WriteLine(command)
        End Sub

        ''' <summary>
        ''' Counts prefix matches, not whole lines. Count("block") also counts every "block 0x…"
        ''' line.
        ''' </summary>
        Function Count(start As String) As Integer
            SyncLock Lines
                Return Lines.Where(Function(line) line.StartsWith(start)).Count()
            End SyncLock
        End Function

        Function WaitFor(start As String, Optional seconds As Integer = 10) As Boolean
            ' Waits through PumpUntil for the first line that starts with start.
            Return PumpUntil(Function() Count(start) > 0, seconds)
        End Function

        Sub Dispose() Implements IDisposable.Dispose
            ' Asks the unit to quit, waits up to 5 s, then kills it so one test cannot leave the
            ' process behind for the next.
            Send("quit")
            If Not Unit.WaitForExit(5000) Then Unit.Kill()
        End Sub
    End Class

    ''' <summary>
    ''' A faulty unit on port COM9: it answers each command byte from a table (by default a
    ''' SMSB482, firmware 2.02, with empty status and operator), after reading the argument bytes
    ''' that command carries, and keeps the command bytes it got.
    ''' </summary>
    Private Class FakeUnit
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system choose a free port. The chosen port is written into the device
        ''' file so the program finds this listener.
        ''' </summary>
        Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' A key=value file in the folder Devices.Find searches. It makes COM9 appear as a plugged
        ''' port until Dispose deletes it.
        ''' </summary>
        Private ReadOnly DeviceFile As String = IO.Path.Combine(Devices.Folder, "fake.dev")
        ''' <summary>
        ''' The command byte of each request, in arrival order, shared with Count under a lock.
        ''' </summary>
        Private ReadOnly Commands As New List(Of Integer)

        Sub New(faults As Dictionary(Of Integer, Func(Of Byte(), Byte())))
            ' Default replies: command 8 gets {3, 2, 2}, 16 gets 36 zero bytes and 33 gets 20 zero
            ' bytes. An entry in faults replaces the default for its command, and any other
            ' command gets an empty reply.
            Dim replies As New Dictionary(Of Integer, Func(Of Byte(), Byte())) From {
                {9, Function(arg) {1}}, {8, Function(arg) {3, 2, 2}}, {16, Function(arg) New Byte(35) {}}, {33, Function(arg) New Byte(19) {}}}
            For Each fault In faults
                replies(fault.Key) = fault.Value
            Next
            Listener.Start()
            IO.Directory.CreateDirectory(Devices.Folder)
            IO.File.WriteAllLines(DeviceFile, {"Win32_SerialPort.DeviceID=COM9", "Win32_SerialPort.PNPDeviceID=USB\VID_04D8&PID_0057\FAKE",
                                               "Win32_SerialPortConfiguration.Caption=COM9", "TcpPort=" & CType(Listener.LocalEndpoint, IPEndPoint).Port})
            Dim server As New Threading.Thread(Sub() Serve(replies)) With {.IsBackground = True}
            server.Start()
        End Sub

        Private Sub Serve(replies As Dictionary(Of Integer, Func(Of Byte(), Byte())))
            Try
                Do
                    ' Serves one connection at a time until it closes, then accepts the next.
                    ' Listener.Stop in Dispose makes AcceptTcpClient throw, and the empty Catch
                    ' ends the thread.
                    Using client = Listener.AcceptTcpClient(), s = client.GetStream()
                        Dim cmd As Integer = s.ReadByte()
                        While cmd >= 0
                            ' The argument length depends on the command: 21 takes 63 bytes, 17
                            ' takes 9, 18 and 27 take 2, and any other command takes 0, which
                            ' makes arg an empty array.
                            Dim arg(If(cmd = 21, 63, If(cmd = 17, 9, If(cmd = 18 OrElse cmd = 27, 2, 0))) - 1) As Byte
                            For i As Integer = 0 To arg.Length - 1
                                ' If the connection closes partway through an argument, ReadByte
                                ' returns -1 and CByte throws, which ends Serve entirely rather
                                ' than just this connection.
                                arg(i) = CByte(s.ReadByte())
                            Next
                            SyncLock Commands
                                Commands.Add(cmd)
                            End SyncLock
                            ' A reply function gets the argument bytes, so a fault can echo them;
                            ' the write test echoes bytes 60 and 61 of command 21.
                            Dim reply As Byte() = If(replies.ContainsKey(cmd), replies(cmd)(arg), {})
                            s.Write(reply, 0, reply.Length)
                            ' A return of -1 means the client closed, which ends this connection's
                            ' loop.
                            cmd = s.ReadByte()
                        End While
                    End Using
                Loop
            Catch ex As Exception
            End Try
        End Sub

        Function Count(cmd As Integer) As Integer
            SyncLock Commands
                Return Commands.Where(Function(c) c = cmd).Count()
            End SyncLock
        End Function

        Sub Dispose() Implements IDisposable.Dispose
            ' Deleting the file first makes the port vanish for the program before the listener
            ' stops.
            IO.File.Delete(DeviceFile)
            Listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' Starts the program's link and waits until it has read the unit's model and revision.
    ''' </summary>
    Private Shared Function Connect() As Link
        Dim started As New Link
        Dim connected As Boolean
        ' The handler is attached before Start so a Connected raised at once is not missed.
        AddHandler started.Connected, Sub() connected = True
        started.Start()
        ' Fails the test unless the link connects within PumpUntil's default time.
        Assert.True(PumpUntil(Function() connected))
        Return started
    End Function

    ''' <summary>
    ''' Runs job on the program's link connected to a unit stand-in started with args.
    ''' </summary>
    Private Shared Sub WithLink(args As String(), job As Action(Of UnitStandIn, Link))
        Using unit As New UnitStandIn(args)
            Dim butler As Link = Connect()
            Try
                job(unit, butler)
            Finally
                ' The value returned by Close is invoked at once. It sits in Finally so a failed
                ' job still closes the link before the unit process quits.
                butler.Close().Invoke()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs job on the main form, started as the program does beside a unit stand-in started with
    ''' args, once its first full read has filled it.
    ''' </summary>
    Private Shared Sub WithMainForm(args As String(), job As Action(Of UnitStandIn, Form1))
        Using unit As New UnitStandIn(args)
            Dim form As Form1 = StartMainForm()
            Try
                ' Button2 becomes enabled only after the form's first full read, so the job waits
                ' up to 60 s for it.
                Assert.True(PumpUntil(Function() form.Button2.Enabled, 60))
                job(unit, form)
            Finally
                CloseMainForm(form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Once a form titled title shows within 30 s, on this thread (modal) or another, runs answer
    ''' on it on its own thread.
    ''' </summary>
    Private Shared Sub Answer(title As String, answer As Action(Of Form))
        ' A Windows Forms timer ticks only while this thread pumps messages. That happens in
        ' PumpUntil or in the message loop of a modal box shown on this thread, which is why
        ' Answer must be called before the action that opens the box.
        Dim timer As New Timer With {.Interval = 100}
        Dim deadline As Date = Now.AddSeconds(30)
        AddHandler timer.Tick, Sub()
                                   Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
                                   ' With no match yet the tick returns and tries again 100 ms
                                   ' later. After 30 s the timer is disposed and answer never
                                   ' runs.
                                   If box Is Nothing AndAlso Now < deadline Then Return
                                   timer.Dispose()
                                   ' BeginInvoke runs answer on the thread that owns the box,
                                   ' whichever thread that is.
                                   If box IsNot Nothing Then box.BeginInvoke(answer, box)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Sub Click(title As String, caption As String)
        ' Ampersands are removed, so a caption of "&Yes" matches "Yes". First throws on the box's
        ' thread if no button matches.
        Answer(title, Sub(box) box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = caption).PerformClick())
    End Sub

    <Fact>
    Public Sub Connect_ReadsModelRevisionStatusAndOperator()
        WithLink({"--model", "242", "--hardware", "4", "--revision", "123"},
            Sub(unit, butler)
                Assert.Equal(Link.Models.SMSB242, butler.DeviceModel)
                Assert.Equal(4, butler.HWVersion)
                Assert.Equal(123, butler.Revision)
                ' Input 3 sets bit 2, so DigitalInputsStatus is expected to be 4 (1 shifted left
                ' 2).
                unit.Send("input 3 on")
                unit.Send("an1 -55 1 mA")
                unit.Send("operator Test Net")
                Assert.True(PumpUntil(Function() butler.SystemStatus IsNot Nothing AndAlso butler.SystemStatus.Ch1_value = -55))
                Assert.Equal(CByte(4), butler.SystemStatus.DigitalInputsStatus)
                Assert.Equal("mA", butler.SystemStatus.Ch1_Symbol)
                Assert.Equal(2000, butler.SystemStatus.DateTime.Year)
                ' The operator name gets 12 s, longer than the 10 s allowed for the status.
                Assert.True(PumpUntil(Function() butler.Get_Operator = "Test Net", 12))
            End Sub)
    End Sub

    <Fact>
    Public Sub UnplugAndPlug_DisconnectsThenConnectsAgain()
        WithLink({},
            Sub(unit, butler)
                Dim disconnected, connected As Boolean
                AddHandler butler.Disconnected, Sub() disconnected = True
                AddHandler butler.Connected, Sub() connected = True
                ' The unit process simulates unplugging, and the link must raise Disconnected
                ' before the plug command.
                unit.Send("unplug")
                Assert.True(PumpUntil(Function() disconnected))
                unit.Send("plug")
                Assert.True(PumpUntil(Function() connected))
            End Sub)
    End Sub

    <Fact>
    Public Sub ReadEepromFull_DeliversTheUnitsWholeImage()
        WithLink({},
            Sub(unit, butler)
                Dim done As Boolean, last As Integer
                AddHandler butler.ReadDataComplete, Sub() done = True
                AddHandler butler.ProgressChanged, Sub(sender, e) last = e.ProgressValue
                butler.ReadEepromFull()
                Assert.True(PumpUntil(Function() done, 60))
                ' 32767 is one less than the 512 × 64 = 32768 bytes of the image built in the next
                ' test.
                Assert.Equal(32767, last)
                Assert.Equal(Global.SMSBxx2.My.Resources.FactoryFile, butler.ReadBuffer.bytes)
            End Sub)
    End Sub

    <Fact>
    Public Sub WriteEepromFull_StoresBlocksOneTo360AppliesAndReadsBack()
        WithLink({},
            Sub(unit, butler)
                Dim image As New Global.SMSBxx2.eeprom
                For block As Integer = 0 To 511
                    ' Every block gets distinct text so a block written to the wrong place shows
                    ' up in the read-back.
                    image(block) = myControls.ByteConversion.AsciiToBytes(String.Format("block {0} of the test image, which fills all of its 64 bytes", block), 64)
                Next
                Dim done As Boolean
                AddHandler butler.ReadDataComplete, Sub() done = True
                butler.WriteBuffer = image
                butler.WriteEepromFull()
                Assert.True(PumpUntil(Function() done, 90))
                ' Only blocks 1 to 360 are written, each reported once as "block 0x…", and the
                ' settings are applied once.
                Assert.Equal(360, unit.Count("block 0x"))
                Assert.Equal(1, unit.Count("settings applied"))
                Dim factory As New Global.SMSBxx2.eeprom With {.bytes = Global.SMSBxx2.My.Resources.FactoryFile}
                For block As Integer = 0 To 511
                    ' Example: block 5 reads back as bytes 0–59 from the test image and bytes
                    ' 60–63 from the factory image, while blocks 0 and 361 to 511 read back wholly
                    ' factory.
                    Dim expected As Byte() = If(block >= 1 AndAlso block <= 360, image(block).Take(60).Concat(factory(block).Skip(60)).ToArray(), factory(block))
                    Assert.Equal(expected, butler.ReadBuffer(block))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Calibrate_ReachesTheUnitForEachChannel()
        WithLink({},
            Sub(unit, butler)
                ' The answer is armed before the call because the call may show the "Calibrate
                ' AN1" box modally on this thread.
                Click("Calibrate AN1", "OK")
                butler.calibratech1()
                Assert.True(unit.WaitFor("AN1 calibrated"))
                Click("Calibrate AN2", "OK")
                butler.calibratech2()
                Assert.True(unit.WaitFor("AN2 calibrated"))
                ' The flag clears only once the box that follows the unit's answer is closed.
                Assert.True(PumpUntil(Function() Not Member(butler, "Calch2flag")))
            End Sub)
    End Sub

    <Fact>
    Public Sub RelayButtons_ToggleTheUnitsRelays_TwoOnTheSMSB242()
        WithMainForm({"--model", "242"},
            Sub(unit, form)
                ' The SMSB242 has two relays, so Button4 and Button5 stay hidden.
                Assert.False(form.Button4.Visible Or form.Button5.Visible)
                form.Button2.PerformClick()
                Assert.True(unit.WaitFor("relay 1 on"))
                form.Button3.PerformClick()
                Assert.True(unit.WaitFor("relay 2 on"))
                Dim butler As Link = Member(form, "Butler")
                ' 3 means bits 0 and 1 are both set, so both relays are on.
                Assert.True(PumpUntil(Function() butler.SystemStatus.RelaysStatus = 3))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClockButton_SetsTheUnitsClock_DisabledWhileAutoUpdate()
        WithMainForm({},
            Sub(unit, form)
                ' Checking the box disables Button1 at once, without waiting for the unit.
                form.CheckBox1.Checked = True
                Assert.False(form.Button1.Enabled)
                form.CheckBox1.Checked = False
                form.Button1.PerformClick()
                Assert.True(unit.WaitFor("clock set"))
                Dim butler As Link = Member(form, "Butler")
                ' The unit's clock must read back within 5 s of this machine's time.
                Assert.True(PumpUntil(Function() Math.Abs((butler.SystemStatus.DateTime - Now).TotalSeconds) < 5))
            End Sub)
    End Sub

    <Fact>
    Public Sub FactoryReset_OnlyYesWritesTheFactoryImage()
        WithMainForm({},
            Sub(unit, form)
                ' The confirmation box's title comes from the form's current language, so it is
                ' looked up rather than written out.
                Dim title As String = myControls.Localizations.GetLanguage(form.SetLanguage).GetString("systr6")
                For Each caption As String In {"No", "Cancel"}
                    Click(title, caption)
                    form.FactoryResetToolStripMenuItem.PerformClick()
                    ' This is a plain 2 s wait, since the condition is never true, so a write
                    ' started after No or Cancel would have time to show up.
                    PumpUntil(Function() False, 2)
                    Assert.Equal(0, unit.Count("block"))
                Next
                Click(title, "Yes")
                form.FactoryResetToolStripMenuItem.PerformClick()
                Assert.True(unit.WaitFor("settings applied", 60))
                Assert.Equal(360, unit.Count("block 0x"))
            End Sub)
    End Sub

    <Fact>
    Public Sub SystemLog_ListsAQueuedDebugLine()
        WithMainForm({},
            Sub(unit, form)
                unit.Send("debug Input 3 alarm sent")
                ' The debug text must appear in the second cell of the log grid's first row.
                Assert.True(PumpUntil(Function() CStr(form.DataGridView1.Rows(0).Cells(1).Value) = "Input 3 alarm sent"))
            End Sub)
    End Sub

    <Fact>
    Public Sub Convert_SendsTheModeOfTheUnitsModel()
        WithMainForm({"--model", "242"},
            Sub(unit, form)
                form.ToolStripButton7.PerformClick()
                Assert.True(unit.WaitFor("system mode 1"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Flash writes the program's own two parts through the flasher; the form's link finds the
    ''' unit again with the new firmware.
    ''' </summary>
    <Fact>
    Public Sub Flash_WritesBothPartsAndTheLinkComesBack()
        WithMainForm({"--revision", "201"},
            Sub(unit, form)
                ' The private click handler is called by reflection, so the test does not depend
                ' on the button being visible.
                Invoke(form, "ToolStripButton8_Click", form, EventArgs.Empty)
                Assert.True(unit.WaitFor("P1 written"))
                Assert.True(unit.WaitFor("P2 written, firmware 2.02"))
                ' After flashing, the link must reconnect and report revision 202 within 20 s.
                Assert.True(PumpUntil(Function() CType(Member(form, "Butler"), Link).Revision = 202, 20))
            End Sub)
    End Sub

    ''' <summary>
    ''' The unit shows up as the bootloader only 7 s after the command: Flash waits for it.
    ''' </summary>
    <Fact>
    Public Sub Flash_WaitsForTheBootloaderToShowUp()
        WithMainForm({"--revision", "201"},
            Sub(unit, form)
                Dim announced As String = IO.Path.Combine(Devices.Folder, "unit.dev")
                Task.Run(Sub()
                             ' SpinUntil has no timeout. It waits for the unit process to switch
                             ' to bootloader mode before hiding the device file for 7 s.
                             Threading.SpinWait.SpinUntil(Function() unit.Count("plugged as the bootloader") > 0)
                             IO.File.Move(announced, IO.Path.ChangeExtension(announced, ".late"))
                             Threading.Thread.Sleep(7000)
                             IO.File.Move(IO.Path.ChangeExtension(announced, ".late"), announced)
                         End Sub)
                ' An "Error!" box is answered with OK only if one appears within 30 s.
                Click("Error!", "OK")
                Invoke(form, "ToolStripButton8_Click", form, EventArgs.Empty)
                Assert.True(unit.WaitFor("P2 written, firmware 2.02"))
            End Sub)
    End Sub

    <Fact>
    Public Sub FileExit_ClosesTheLinkAndTheProgram()
        WithMainForm({},
            Sub(unit, form)
                form.EsciToolStripMenuItem.PerformClick()
                Assert.True(PumpUntil(Function() form.IsDisposed OrElse Not form.Visible, 20))
                ' Waits until a serial port reports IsBusy False, which shows the program has
                ' released the port.
                Assert.True(PumpUntil(Function() Devices.Find("Win32_SerialPortConfiguration.IsBusy", "False") IsNot Nothing))
            End Sub)
    End Sub

    ''' <summary>
    ''' Ctrl and Shift are held on the display (xdotool) while About is chosen, as a user does.
    ''' </summary>
    <Fact>
    Public Sub ServiceLogin_ShowsTheServiceButtonsOfEachPassword()
        Dim form As Form1 = StartMainForm()
        Try
            Dim corner As Drawing.Point = form.PointToScreen(Drawing.Point.Empty)
            For Each login In {New With {.Password = "wrong", .Calibrate = False, .Service = False},
                               New With {.Password = "1234", .Calibrate = True, .Service = False},
                               New With {.Password = "matrix", .Calibrate = True, .Service = True}}
                ' The pointer is moved 20 px inside the form's client corner before ctrl+shift is
                ' pressed, so the keys reach this window.
                Diagnostics.Process.Start("xdotool", String.Format("mousemove {0} {1} keydown ctrl+shift", corner.X + 20, corner.Y + 20)).WaitForExit()
                ' The About click is made only once Windows Forms sees exactly Control and Shift
                ' held.
                Assert.True(PumpUntil(Function() Control.ModifierKeys = (Keys.Control Or Keys.Shift)))
                ' The lambda reads this local, which holds the current iteration's password.
                Dim password As String = login.Password
                Answer("Login", Sub(box)
                                    CType(box, Global.SMSBxx2.LoginForm1).PasswordTextBox.Text = password
                                    CType(box, Global.SMSBxx2.LoginForm1).OK.PerformClick()
                                End Sub)
                form.AboutToolStripMenuItem.PerformClick()
                ' The keys are released before the asserts so a failed assert does not leave them
                ' held.
                Diagnostics.Process.Start("xdotool", "keyup ctrl+shift").WaitForExit()
                ' The first login must show none of the extra buttons, the second only 5 and 6,
                ' and the third all four.
                Assert.Equal(login.Calibrate, form.ToolStripButton5.Available And form.ToolStripButton6.Available)
                Assert.Equal(login.Service, form.ToolStripButton7.Available And form.ToolStripButton8.Available)
            Next
        Finally
            CloseMainForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub LoadData_DecodesDateAndCredit_RejectsABadDate()
        Dim status As New Link.SystemStatusClass
        Dim data(35) As Byte
        ' Bytes 0 to 2 give the year counted from 2000, the month and the day, and bytes 4 and 5
        ' give the hour and minute. So 26, 12, 15, 10, 30 decodes to 15 December 2026 at 10:30.
        data(0) = 26 : data(1) = 12 : data(2) = 15 : data(4) = 10 : data(5) = 30
        ' Bytes 32 and 33 hold the credit. &HFF9C must read as "Null".
        data(32) = &HFF : data(33) = &H9C
        Assert.True(status.LoadData(data))
        Assert.Equal(New DateTime(2026, 12, 15, 10, 30, 0), status.DateTime)
        Assert.Equal("Null", status.Credit)
        ' &H04D2 is 1234, which must read as 12.34 in the current culture.
        data(32) = &H4 : data(33) = &HD2
        Assert.True(status.LoadData(data))
        Assert.Equal((12.34).ToString(), status.Credit)
        ' Month 13 makes LoadData return False and reset DateTime to its default.
        data(1) = 13
        Assert.False(status.LoadData(data))
        Assert.Equal(New DateTime(), status.DateTime)
    End Sub

    ''' <summary>
    ''' The minor byte is read by its hex digits: 1, &amp;H23 is 123; a hex letter fails the read,
    ''' and the link never connects.
    ''' </summary>
    <Theory>
    <InlineData(&H23, 123)>
    <InlineData(&H1A, 0)>
    Public Sub ReadRevision_ReadsTheMinorByteByItsHexDigits(minor As Byte, revision As Integer)
        ' Only command 8 is replaced, with firmware bytes 1 and minor. &H23 reads as digits 2 and
        ' 3, giving 123, while &H1A contains a letter, so Revision stays 0.
        Using unit As New FakeUnit(New Dictionary(Of Integer, Func(Of Byte(), Byte())) From {{8, Function(arg) {3, 1, minor}}})
            Dim butler As New Link
            Dim connected As Boolean
            AddHandler butler.Connected, Sub() connected = True
            butler.Start()
            Try
                ' A connection within 5 s is expected exactly when the revision is nonzero.
                Assert.Equal(revision <> 0, PumpUntil(Function() connected, 5))
                Assert.Equal(revision, butler.Revision)
            Finally
                butler.Close().Invoke()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A block counts only when the unit answers 1 and echoes its address; each block has three
    ''' tries, and a failed block stops the write before the apply.
    ''' </summary>
    <Theory>
    <InlineData(0, 0)>
    <InlineData(1, 1)>
    Public Sub WriteEepromFull_StopsAfterThreeFailedTries(result As Byte, addressError As Byte)
        ' Case (0, 0) answers 0 with the right address; case (1, 1) answers 1 but echoes the
        ' second address byte one higher. Both count as failures.
        Using unit As New FakeUnit(New Dictionary(Of Integer, Func(Of Byte(), Byte())) From {{21, Function(arg) {result, arg(60), CByte(arg(61) + addressError)}}})
            Dim butler As Link = Connect()
            Try
                butler.WriteBuffer = New Global.SMSBxx2.eeprom
                butler.WriteEepromFull()
                Assert.True(PumpUntil(Function() unit.Count(21) >= 3))
                ' Two more seconds show that there is no fourth try and no command 22.
                PumpUntil(Function() False, 2)
                Assert.Equal(3, unit.Count(21))
                Assert.Equal(0, unit.Count(22))
            Finally
                butler.Close().Invoke()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ToggleRelay_IdOutsideOneToFour_TogglesThePreviousRelay()
        WithLink({},
            Sub(unit, butler)
                ' Id 9 is sent before any valid id, so the unit reports relay 0.
                butler.ToggleRelay(9)
                Assert.True(unit.WaitFor("relay 0: no such relay"))
                butler.ToggleRelay(2)
                Assert.True(unit.WaitFor("relay 2 on"))
                ' After relay 2, id 9 acts on relay 2 again and switches it off.
                butler.ToggleRelay(9)
                Assert.True(unit.WaitFor("relay 2 off"))
            End Sub)
    End Sub
End Class
