Imports myControls

''' <summary>
''' The eight settings panels as Form1 joins them: an image read into the panels with
''' ReadFromButler and built back with WriteIntoButler, as for the unit and for a file.
''' </summary>
Public Class PanelTests

    ''' <summary>
    ''' Each test gets a fresh main form, started as the program starts it. The Finally closes it
    ''' even when an assertion throws, so one test's worker thread does not outlive it into the
    ''' next.
    ''' </summary>
    Private Shared Sub WithForm(test As Action(Of Form1))
        Dim form As Form1 = StartMainForm()
        Try
            test(form)
        Finally
            CloseMainForm(form)
        End Try
    End Sub

    ''' <summary>
    ''' The control in a column and row of the panel's table, header row 0.
    ''' </summary>
    Private Shared Function Cell(panel As Control, column As Integer, row As Integer) As Control
        ' Only the first TableLayoutPanel among the panel's direct children is searched. An empty
        ' cell yields Nothing, so a wrong column or row shows up as a null reference in the
        ' caller.
        Return panel.Controls.OfType(Of TableLayoutPanel)().First().GetControlFromPosition(column, row)
    End Function

    Private Shared Function Ascii(block As Byte(), Optional offset As Integer = 0, Optional size As Integer = 60) As String
        ' Fields are zero-padded, so a short text such as "404" is compared after converting the
        ' whole field. The default of 60 bytes matches the SMS text length that the last test pins
        ' down.
        Return ByteConversion.BytesToAscii(block.Skip(offset).Take(size).ToArray())
    End Function

    Private Shared Function Bytes(ParamArray values As Integer()) As Byte()
        ' CByte rejects values outside 0 to 255, so negative numbers are written as their byte
        ' values, such as &HFF and &HCE.
        Return values.Select(Function(v) CByte(v)).ToArray()
    End Function

    <Fact>
    Public Sub EveryPanel_GivesBackTheBlocksItWasGiven()
        WithForm(
            Sub(form)
                Dim eep As New eeprom
                ' The fixed seed gives the same random image on every run and fills every byte of
                ' it, so no field passes just by being zero.
                Call New Random(7).NextBytes(eep.bytes)
                ' Form1 itself keeps only the password and the Auto update byte of block 4, and
                ' the text of block 59.
                eep(4) = Bytes(AscW("1"), AscW("2"), 0, 0, 0, 0, 1).Concat(New Byte(56) {}).ToArray()
                ' Readable text, padded with zeros to the 64-byte block, so that a field the form
                ' shows as text can come back byte for byte.
                eep(59) = ByteConversion.AsciiToBytes("TIM", 64)
                Invoke(form, "ReadFromButler", eep)
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' The random image fills the ring list, so the users grid must offer no row for
                ' one more user.
                Assert.False(DirectCast(Member(form.PanelRing1, "Users"), DataGridView).AllowUserToAddRows, "a 301st ring user")
                ' Blocks 1 to 360 must come back unchanged, except the listed ones, which are left
                ' out of the comparison.
                For Each block As Integer In Enumerable.Range(1, 360).Except({5, 6, 7, 8, 9, 10, 11, 12, 21, 38, 56})
                    Assert.True(eep(block).SequenceEqual(back(block)), "block " & block)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub SimOptions_EditsReachBlocks57And59AndTheCreditFlag()
        WithForm(
            Sub(form)
                Dim p As PanelSimOptions = form.PanelSimOptions1
                ' A zeroed image, so every byte the assertions check comes from the edits below
                ' and not from what was read.
                Invoke(form, "ReadFromButler", New eeprom)
                DirectCast(Cell(p, 0, 0), CheckBox).Checked = True
                Cell(p, 1, 1).Text = "404"
                Cell(p, 1, 2).Text = "CREDIT"
                Cell(p, 1, 3).Text = "TIM"
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' The checkbox sets byte 0 to 1. The two texts follow in 20-byte fields at offsets
                ' 1 and 21, and the row 3 text goes to block 59.
                Assert.Equal(1, back(57)(0))
                Assert.Equal("404", Ascii(back(57), 1, 20))
                Assert.Equal("CREDIT", Ascii(back(57), 21, 20))
                Assert.Equal("TIM", Ascii(back(59)))
            End Sub)
    End Sub

    <Fact>
    Public Sub Users_PasswordWithZerosShowsItsCharactersAndEditsReachTheirBlocks()
        WithForm(
            Sub(form)
                Dim p As PanelUsers = form.PanelUsers1
                Dim eep As New eeprom
                ' "12" is padded with zeros to 4 bytes, and the panel must show the characters
                ' before the first zero. A 4-character password then fills the field exactly.
                eep(4) = ByteConversion.AsciiToBytes("12", 4)
                Invoke(form, "ReadFromButler", eep)
                Assert.Equal("12", Cell(p, 1, 0).Text)
                Cell(p, 1, 0).Text = "4321"
                ' Row 4 of the users table lands in block 15: the number in bytes 0 to 19, the
                ' name in bytes 20 to 39, and the checkbox as byte 40.
                Cell(p, 1, 4).Text = "+39333"
                Cell(p, 2, 4).Text = "Anna"
                DirectCast(Cell(p, 3, 4), CheckBox).Checked = True
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                Assert.Equal("4321", Ascii(back(4), 0, 4))
                Assert.Equal("+39333", Ascii(back(15), 0, 20))
                Assert.Equal("Anna", Ascii(back(15), 20, 20))
                Assert.Equal(1, back(15)(40))
            End Sub)
    End Sub

    <Fact>
    Public Sub DigitalInputs_EditsReachSettingsAndTexts()
        WithForm(
            Sub(form)
                Dim p As PanelDigitalInputs = form.PanelDigitalInputs1
                Invoke(form, "ReadFromButler", New eeprom)
                DirectCast(Cell(p, 1, 2), CheckBox).Checked = True
                Cell(p, 4, 2).Text = "Door open"
                DirectCast(Cell(p, 5, 8), NumericUpDown).Value = 300
                DirectCast(Cell(p, 6, 8), CheckBox).Checked = True
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' The row 2 checkbox becomes the 4-byte value 1 at offset 4 of block 1. The 300 in
                ' row 8 is stored big-endian at bytes 30 and 31 as 1 and 44, since 1 × 256 + 44 =
                ' 300.
                Assert.Equal(Bytes(1, 0, 0, 0), back(1).Skip(4).Take(4))
                Assert.Equal(Bytes(1, 44), back(1).Skip(30).Take(2))
                ' The row 8 checkbox in column 6 is byte 7 of block 3, and the row 2 text goes to
                ' block 31.
                Assert.Equal(1, back(3)(7))
                Assert.Equal("Door open", Ascii(back(31)))
            End Sub)
    End Sub

    <Fact>
    Public Sub AnalogInputs_EditsReachSettingsAndTexts()
        WithForm(
            Sub(form)
                Dim p As PanelAnalogInputs = form.PanelAnalogInputs1
                Invoke(form, "ReadFromButler", New eeprom)
                DirectCast(Cell(p, 1, 4), CheckBox).Checked = True
                DirectCast(Cell(p, 2, 4), NumericUpDown).Value = -50
                Cell(p, 3, 4).Text = "Too cold"
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' Row 4's checkbox is byte 9 of block 2. The -50 is stored as 16-bit two's
                ' complement at bytes 12 and 13: 65536 − 50 = 65486 = &HFFCE.
                Assert.Equal(Bytes(0, 1, 0, 0, &HFF, &HCE), back(2).Skip(8).Take(6))
                Assert.Equal("Too cold", Ascii(back(42)))
            End Sub)
    End Sub

    <Fact>
    Public Sub Outputs_ShowTheFactoryCommandsAndEditsReachTheirBlocks()
        WithForm(
            Sub(form)
                Dim p As PanelOutputs = form.PanelOutputs1
                ' The factory image supplies the OFF and ON commands that rows 5 and 6 show, where
                ' a zeroed image would leave them empty.
                Invoke(form, "ReadFromButler", New eeprom With {.bytes = Global.SMSBxx2.My.Resources.FactoryFile})
                Assert.Equal("OFF", Cell(p, 1, 5).Text)
                Assert.Equal("ON", Cell(p, 1, 6).Text)
                Cell(p, 2, 1).Text = "Relay 1 off"
                Cell(p, 1, 4).Text = "Pump on"
                Cell(p, 1, 6).Text = "START"
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' Column 2 row 1 goes to block 43, and column 1 rows 4 to 6 go to blocks 50 to 52.
                ' Row 5 was not edited, so it still writes its factory OFF.
                Assert.Equal("Relay 1 off", Ascii(back(43)))
                Assert.Equal("Pump on", Ascii(back(50)))
                Assert.Equal("START", Ascii(back(52)))
                Assert.Equal("OFF", Ascii(back(51)))
            End Sub)
    End Sub

    <Fact>
    Public Sub Notifications_EditsReachPowerfailAndPeriodicBlocks()
        WithForm(
            Sub(form)
                Dim fail As PanelPowerfail = form.PanelPowerfail1, periodic As PanelPeriodic = form.PanelPeriodic1
                Invoke(form, "ReadFromButler", New eeprom)
                DirectCast(Cell(fail, 0, 0), CheckBox).Checked = True
                Cell(fail, 1, 1).Text = "Power back"
                DirectCast(Cell(fail, 1, 2), NumericUpDown).Value = 120
                DirectCast(Cell(periodic, 0, 0), CheckBox).Checked = True
                DirectCast(Cell(periodic, 1, 1), NumericUpDown).Value = 7
                DirectCast(Cell(periodic, 1, 2), NumericUpDown).Value = 8
                DirectCast(Cell(periodic, 2, 2), NumericUpDown).Value = 30
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' Powerfail puts the enable flag in byte 0 and 120 in byte 3 of block 53, with its
                ' text in block 55. Periodic puts the enable flag, 7, 8 and 30 in bytes 0 to 3 of
                ' block 58.
                Assert.Equal(Bytes(1, 0, 0, 120), back(53).Take(4))
                Assert.Equal("Power back", Ascii(back(55)))
                Assert.Equal(Bytes(1, 7, 8, 30), back(58).Take(4))
            End Sub)
    End Sub

    <Fact>
    Public Sub Ring_ListsOnlyFilledSlotsAndGivesBackTheEditedListInOrder()
        WithForm(
            Sub(form)
                Dim p As PanelRing = form.PanelRing1
                Dim list As DataGridView = Member(p, "Users")
                Dim eep As New eeprom
                ' Block 61 holds a number in 20 bytes and a name in 44. Block 62 stays empty and
                ' must not be listed, so three rows show, for blocks 61, 63 and 64.
                eep(61) = ByteConversion.AsciiToBytes("111", 20).Concat(ByteConversion.AsciiToBytes("Ann", 44)).ToArray()
                eep(63) = ByteConversion.AsciiToBytes("333", 64)
                eep(64) = ByteConversion.AsciiToBytes("444", 64)
                Invoke(form, "ReadFromButler", eep)
                Assert.Equal(3, list.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
                list.Rows(0).Cells(1).Value = "Anna"
                ' Clearing the number of the second row (333) drops that row. The added 555 Dan
                ' goes to the end of the list.
                list.Rows(1).Cells(0).Value = ""
                list.Rows.Add("555", "Dan")
                DirectCast(Cell(p, 2, 1), CheckBox).Checked = True
                DirectCast(Cell(p, 1, 2), NumericUpDown).Value = 5
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                ' The checkbox is byte 2 of block 60, and the 5 lands in byte 6. The kept rows are
                ' packed from block 61 in grid order (111 Anna, 444, 555 Dan), and the slot freed
                ' at the end, block 64, is zeroed.
                Assert.Equal(Bytes(0, 0, 1, 0, 0, 0, 5), back(60).Take(7))
                Assert.Equal({"111", "Anna"}, {Ascii(back(61), 0, 20), Ascii(back(61), 20, 20)})
                Assert.Equal({"444", "555", "Dan"}, {Ascii(back(62)), Ascii(back(63), 0, 20), Ascii(back(63), 20, 20)})
                Assert.True(back(64).All(Function(b) b = 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub SetLanguage_RelabelsThePanels()
        WithForm(
            Sub(form)
                ' Setting the property relabels the panels that already exist. The expected texts
                ' are read from the same German resources.
                form.SetLanguage = Localizations.languages.de
                Dim rsx = Localizations.GetLanguage(Localizations.languages.de)
                Assert.Equal(rsx.GetString("pnstr01"), Cell(form.PanelDigitalInputs1, 0, 0).Text)
                Assert.Equal(rsx.GetString("pnstr18"), DirectCast(Member(form.PanelRing1, "Users"), DataGridView).Columns(0).HeaderText)
                ' Pins the German value, so the test fails if the lookup falls back to another
                ' language's text, where both sides of the checks above would still agree.
                Assert.Equal("Eingang", rsx.GetString("pnstr01"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ValidateData_BringsTypedValuesIntoRange()
        WithForm(
            Sub(form)
                Dim digital As PanelDigitalInputs = form.PanelDigitalInputs1, analog As PanelAnalogInputs = form.PanelAnalogInputs1
                Invoke(form, "ReadFromButler", New eeprom)
                ' ValidateData clamps typed text that is out of range. 9999 seconds becomes 3600
                ' (&HE10 at bytes 2 and 3 of block 1), 99999 becomes 32767 (&H7FFF), and 500
                ' becomes 100, while the 100 in row 3 stays.
                Cell(digital, 5, 1).Text = "9999"
                Cell(analog, 2, 1).Text = "99999"
                Cell(analog, 2, 3).Text = "100"
                Cell(analog, 2, 4).Text = "500"
                digital.ValidateData()
                analog.ValidateData()
                Assert.Equal("3600", Cell(digital, 5, 1).Text)
                Assert.Equal("100", Cell(analog, 2, 4).Text)
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                Assert.Equal(Bytes(&HE, &H10), back(1).Skip(2).Take(2))
                Assert.Equal(Bytes(&H7F, &HFF, 0, 0), back(2).Skip(2).Take(4))
                Assert.Equal(Bytes(0, 100, 0, 100), back(2).Skip(10).Take(4))
            End Sub)
    End Sub

    <Fact>
    Public Sub NumberTypedWithOneKey_ReachesTheBlock()
        WithForm(
            Sub(form)
                Invoke(form, "ReadFromButler", New eeprom)
                ' The text is set without the control ever losing focus or being validated, yet
                ' WriteIntoButler must still store 5 in bytes 5 and 6 of block 60.
                Cell(form.PanelRing1, 1, 2).Text = "5"
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                Assert.Equal(Bytes(0, 5), back(60).Skip(5).Take(2))
            End Sub)
    End Sub

    <Fact>
    Public Sub Model_ShowsOnlyTheInputsAndRelaysTheModelHas()
        WithForm(
            Sub(form)
                For Each m As Integer In {0, 1}
                    ' m = 0 picks the smaller model through LinkLabel2, and m = 1 the larger one
                    ' through LinkLabel1. The handlers take a sender and event arguments, both
                    ' passed as Nothing.
                    Invoke(form, If(m = 0, "LinkLabel2_LinkClicked", "LinkLabel1_LinkClicked"), Nothing, Nothing)
                    ' A control reports Visible as False while its tab page is not shown, so each
                    ' page is selected before its cells are checked.
                    form.DotNetBarTabcontrol1.SelectedTab = form.TabPage4
                    Assert.True(Cell(form.PanelDigitalInputs1, 2, 4).Visible)
                    ' Digital row 4 and outputs row 2 show for both models. Digital row 5, outputs
                    ' row 3 and the ring cell at column 3 row 1 show only for the larger one.
                    Assert.Equal(m = 1, Cell(form.PanelDigitalInputs1, 2, 5).Visible)
                    form.DotNetBarTabcontrol1.SelectedTab = form.TabPage6
                    Assert.True(Cell(form.PanelOutputs1, 1, 2).Visible)
                    Assert.Equal(m = 1, Cell(form.PanelOutputs1, 1, 3).Visible)
                    form.DotNetBarTabcontrol1.SelectedTab = form.TabPage7
                    Assert.Equal(m = 1, Cell(form.PanelRing1, 3, 1).Visible)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub SmsText_FitsTheSixtyBytesThatReachTheUnit()
        WithForm(
            Sub(form)
                Dim box As TextBox = Cell(form.PanelDigitalInputs1, 2, 1)
                Dim eep As New eeprom
                ' Block 22 is filled with 64 "b" bytes so the test can see which bytes the form
                ' overwrites.
                eep(22) = Enumerable.Repeat(CByte(AscW("b")), 64).ToArray()
                Invoke(form, "ReadFromButler", eep)
                Assert.Equal(60, box.MaxLength)
                ' Setting Text in code is not limited by MaxLength, so all 70 characters reach the
                ' box. Only the first 60 are written, and bytes 60 to 63 keep the "b" bytes that
                ' were read.
                box.Text = New String("a"c, 70)
                Dim back As eeprom = Invoke(form, "WriteIntoButler")
                Assert.Equal(New String("a"c, 60) & "bbbb", Ascii(back(22), 0, 64))
            End Sub)
    End Sub
End Class
