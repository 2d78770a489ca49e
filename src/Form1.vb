' Main window that talks to an SMSBxx2 unit through Butler, shows its live state in Synoptic1, and
' lets the user edit, load, save and write the unit's eeprom image through a set of panels. On
' Connected the form picks a model layout, disables editing and asks for a full read.
' ReadDataComplete then spreads the returned blocks into the panels through ReadFromButler and
' re-enables the controls. WriteIntoButler gathers the panels back into an eeprom image, which
' goes either to the device or to a .bin file; a loaded file of the right size goes through the
' same ReadFromButler path. SetLanguage sets all visible text and must run before Butler starts,
' because the event handlers read Rsxlng.
Imports System.Management

Public Class Form1
    ''' <summary>
    ''' Set on each Connected and cleared after the first ReadDataComplete, so the firmware check
    ''' runs once per connection and not after later manual reads.
    ''' </summary>
    Private first_connection As Boolean
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below follow whichever instance is assigned,
    ''' including the one recreated in soft_upd.
    ''' </summary>
    Private WithEvents Butler As SMSBxx2
    ''' <summary>
    ''' Resource manager for the current language, replaced on every SetLanguage assignment; the
    ''' Connected, Disconnected and factory reset texts are read from it.
    ''' </summary>
    Private Rsxlng As System.Resources.ResourceManager
    Private lng As myControls.Localizations.languages
    ''' <summary>
    ''' Position in the four-step placeholder cycle shown while the unit reports no credit; it
    ''' persists between status events.
    ''' </summary>
    Private credit_game As Integer

    ''' <summary>
    ''' Holds the last image read from the device.
    ''' </summary>
    Private tempeeprom As eeprom

    ''' <summary>
    ''' Layout choice passed to Synoptic1 and the panels; Butler's model codes are mapped onto it in
    ''' Butler_Connected.
    ''' </summary>
    Enum Modelli
        SMSB242
        SMSB482
    End Enum

    ''' <summary>
    ''' Called without Await from Form1_Load, so Butler is created and started before the check
    ''' finishes. silent is passed straight to the update check.
    ''' </summary>
    Private Async Sub soft_upd(ByVal silent As Boolean)
        If Await software_update.CheckForUpdates(silent) Then
            ' After a successful download the form closes and End stops the process at once. If
            ' the update was found but not downloaded, Butler is closed, recreated and restarted.
            If Await software_update.Download Then
                Me.Close()
                End
            End If
            ' Reached only when an update check returned True but Download did not, so the running
            ' link is replaced by a fresh instance.
            Await Task.Run(Butler.Close())
            Butler = New SMSBxx2
            Butler.Start()
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The title shows only the major and minor parts of the assembly version, for example 3.1.
        Me.Text = "SMSBxx2-V3 Series v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor

        ' A stored Lingua of 255 means no choice has been saved yet. The OS UI culture then
        ' decides, and any language other than en, de, it or fr falls back to English without
        ' saving the result.
        If My.Settings.Lingua = 255 Then
            Dim lingua = My.Computer.Info.InstalledUICulture.TwoLetterISOLanguageName()
            Select Case lingua
                Case "en" : SetLanguage = myControls.Localizations.languages.en
                Case "de" : SetLanguage = myControls.Localizations.languages.de
                Case "it" : SetLanguage = myControls.Localizations.languages.it
                Case "fr" : SetLanguage = myControls.Localizations.languages.fr
                Case Else : SetLanguage = myControls.Localizations.languages.en
            End Select
        Else
            SetLanguage = My.Settings.Lingua
        End If

        ' Every tab is selected once, from the last index down to 0, so the loop leaves the first
        ' tab showing.
        DotNetBarTabcontrol1.SelectedIndex = 8
        For Idx = DotNetBarTabcontrol1.TabPages.Count - 1 To 0 Step -1
            DotNetBarTabcontrol1.SelectedIndex = Idx
        Next

        ' The update check starts first but is not awaited. Butler is created right after, and
        ' soft_upd may later replace it.
        soft_upd(True)
        Butler = New SMSBxx2
        Butler.Start()
    End Sub

    ''' <summary>
    ''' Unlike start-up, this check runs with silent set to False.
    ''' </summary>
    Private Sub CercaAggiornamentiToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CercaAggiornamentiToolStripMenuItem.Click
        soft_upd(False)
    End Sub
    ''' <summary>
    ''' Each language item saves its choice before applying it, so the next start skips the 255
    ''' auto-detect branch.
    ''' </summary>
    Private Sub DeutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeutToolStripMenuItem.Click
        My.Settings.Lingua = myControls.Localizations.languages.de
        My.Settings.Save()
        SetLanguage = myControls.Localizations.languages.de
    End Sub
    Private Sub EnglishToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnglishToolStripMenuItem.Click
        My.Settings.Lingua = myControls.Localizations.languages.en
        My.Settings.Save()
        SetLanguage = myControls.Localizations.languages.en
    End Sub
    Private Sub FrançaisToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FrançaisToolStripMenuItem.Click
        My.Settings.Lingua = myControls.Localizations.languages.fr
        My.Settings.Save()
        SetLanguage = myControls.Localizations.languages.fr
    End Sub
    Private Sub ItalianoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ItalianoToolStripMenuItem.Click
        My.Settings.Lingua = myControls.Localizations.languages.it
        My.Settings.Save()
        SetLanguage = myControls.Localizations.languages.it
    End Sub

    ''' <summary>
    ''' The setter ticks exactly one of the four menu items for de, en, fr or it and then reloads
    ''' every caption from the matching resource set. Any other value leaves the ticks unchanged but
    ''' still loads resources for it.
    ''' </summary>
    Public Property SetLanguage As myControls.Localizations.languages
        Get
            Return lng
        End Get
        Set(value As myControls.Localizations.languages)
            lng = value

            Select Case lng
                Case myControls.Localizations.languages.de
                    DeutToolStripMenuItem.Checked = True
                    EnglishToolStripMenuItem.Checked = False
                    FrançaisToolStripMenuItem.Checked = False
                    ItalianoToolStripMenuItem.Checked = False
                Case myControls.Localizations.languages.en
                    DeutToolStripMenuItem.Checked = False
                    EnglishToolStripMenuItem.Checked = True
                    FrançaisToolStripMenuItem.Checked = False
                    ItalianoToolStripMenuItem.Checked = False
                Case myControls.Localizations.languages.fr
                    DeutToolStripMenuItem.Checked = False
                    EnglishToolStripMenuItem.Checked = False
                    FrançaisToolStripMenuItem.Checked = True
                    ItalianoToolStripMenuItem.Checked = False
                Case myControls.Localizations.languages.it
                    DeutToolStripMenuItem.Checked = False
                    EnglishToolStripMenuItem.Checked = False
                    FrançaisToolStripMenuItem.Checked = False
                    ItalianoToolStripMenuItem.Checked = True
            End Select
            Rsxlng = myControls.Localizations.GetLanguage(lng)
            FileToolStripMenuItem.Text = Rsxlng.GetString("mnstr01")
            CaricaDatiToolStripMenuItem.Text = Rsxlng.GetString("mnstr02")
            SalvaDatiToolStripMenuItem.Text = Rsxlng.GetString("mnstr03")
            EsciToolStripMenuItem.Text = Rsxlng.GetString("mnstr05")
            OpzioniToolStripMenuItem.Text = Rsxlng.GetString("mnstr06")
            LinguaToolStripMenuItem.Text = Rsxlng.GetString("mnstr08")
            AiutoToolStripMenuItem.Text = Rsxlng.GetString("mnstr09")
            ManualeToolStripMenuItem.Text = Rsxlng.GetString("mnstr10")
            QuickReferenceToolStripMenuItem.Text = Rsxlng.GetString("mnstr11")
            CercaAggiornamentiToolStripMenuItem.Text = Rsxlng.GetString("mnstr12")
            AboutToolStripMenuItem.Text = Rsxlng.GetString("mnstr13")
            ToolStripButton1.Text = Rsxlng.GetString("tsstr1")
            ToolStripButton2.Text = Rsxlng.GetString("tsstr2")
            ToolStripButton3.Text = Rsxlng.GetString("tsstr3")
            ToolStripButton4.Text = Rsxlng.GetString("tsstr4")
            Label1.Text = Rsxlng.GetString("syn01")
            Button1.Text = Rsxlng.GetString("syn02")
            ' The four relay buttons share one resource string.
            Button2.Text = Rsxlng.GetString("syn03")
            Button3.Text = Rsxlng.GetString("syn03")
            Button4.Text = Rsxlng.GetString("syn03")
            Button5.Text = Rsxlng.GetString("syn03")
            TabPage1.Text = Rsxlng.GetString("tpstr1")
            TabPage2.Text = Rsxlng.GetString("tpstr2")
            TabPage3.Text = Rsxlng.GetString("tpstr3")
            TabPage4.Text = Rsxlng.GetString("tpstr4")
            TabPage5.Text = Rsxlng.GetString("tpstr5")
            TabPage6.Text = Rsxlng.GetString("tpstr6")
            TabPage7.Text = Rsxlng.GetString("tpstr7")
            TabPage8.Text = Rsxlng.GetString("tpstr8")

            ' The eight panels relabel themselves from the same language value.
            PanelSimOptions1.Language = lng
            PanelUsers1.Language = lng
            PanelDigitalInputs1.Language = lng
            PanelAnalogInputs1.Language = lng
            PanelOutputs1.Language = lng
            PanelRing1.Language = lng
            PanelPowerfail1.Language = lng
            PanelPeriodic1.Language = lng
        End Set
    End Property

    ''' <summary>
    ''' Model codes map as follows: SMSB482 and 255 both use the 482 layout with the toolbar shown,
    ''' and SMSB242 uses the 242 layout. Any other code keeps the front panel visible with the
    ''' toolbar hidden, though the 482 layout is still applied underneath.
    ''' </summary>
    Private Sub Butler_Connected(sender As Object, e As EventArgs) Handles Butler.Connected
        first_connection = True

        If Butler.DeviceModel = SMSBxx2.Models.SMSB482 Then
            PanelloFronte.Visible = False
            ToolStrip1.Visible = True
            ImpostaModello(Modelli.SMSB482)
        ElseIf Butler.DeviceModel = SMSBxx2.Models.SMSB242 Then
            PanelloFronte.Visible = False
            ToolStrip1.Visible = True
            ImpostaModello(Modelli.SMSB242)
        ElseIf Butler.DeviceModel = 255 Then
            PanelloFronte.Visible = False
            ToolStrip1.Visible = True
            ImpostaModello(Modelli.SMSB482)
        Else
            PanelloFronte.Visible = True
            ToolStrip1.Visible = False
            ImpostaModello(Modelli.SMSB482)
        End If

        Synoptic1.SetVersion = Butler.Revision
        OfflineToolStripMenuItem.Enabled = False
        ' Editing stays disabled until the read started at the end of this handler raises
        ' ReadDataComplete.
        frmenabled(False)
        StatusLabel1.Image = My.Resources.usb_connected_16
        StatusLabel1.Text = Rsxlng.GetString("systr7")
        FactoryResetToolStripMenuItem.Enabled = True
        ' A full read is started on every connection, so the panels always reflect the device
        ' after connecting.
        Butler.ReadEepromFull()
    End Sub

    Private Sub Butler_Disconnected(sender As Object, e As EventArgs) Handles Butler.Disconnected
        first_connection = False

        ' If offline mode is checked, the panels stay visible after the unit disconnects. Any
        ' exception while resetting the UI ends the process.
        Try
            If OfflineToolStripMenuItem.Checked = False Then
                PanelloFronte.Visible = True
                ToolStrip1.Visible = False
            End If

            OfflineToolStripMenuItem.Enabled = True
            frmenabled(False)
            StatusLabel1.Image = My.Resources.usb_disconnected_16
            StatusLabel1.Text = Rsxlng.GetString("systr8")

            ' Synoptic1 is reset in three steps: version cleared, hidden if visible, then cleared.
            If Synoptic1 IsNot Nothing Then Synoptic1.SetVersion = 0
            If Synoptic1 IsNot Nothing AndAlso Synoptic1.IsVisible Then Synoptic1.HideAll()
            If Synoptic1 IsNot Nothing Then Synoptic1.Clear()
            FactoryResetToolStripMenuItem.Enabled = False
        Catch ex As Exception
            End
        End Try
    End Sub

    ''' <summary>
    ''' Both progress values come from the event. ProgressMax is raised to at least 100 before the
    ''' percentage is computed. For example, a value of 30 of 60 gives 50%, while 30 of 50 becomes
    ''' 30 of 100 and gives 30%. A value outside 0 to 100 makes the assignment throw, and that
    ''' update is silently skipped.
    ''' </summary>
    Private Sub Butler_ProgressChanged(sender As Object, e As SMSBxx2.ProgressEventargs) Handles Butler.ProgressChanged
        Try
            StatusProgress1.Minimum = 0
            StatusProgress1.Maximum = 100

            If e.ProgressMax < StatusProgress1.Maximum Then
                e.ProgressMax = StatusProgress1.Maximum
            End If

            ' The division is floating point, and CInt then rounds to the nearest integer using
            ' banker's rounding on .5.
            Dim Perc As Integer = CInt((e.ProgressValue * 100) / e.ProgressMax)
            StatusProgress1.Value = Perc

            StatusLabel2.Text = Perc & "%"

        Catch ex As Exception
        End Try
    End Sub

    Private Sub Butler_StatusChanged(sender As Object, e As EventArgs) Handles Butler.StatusChanged
        ' Synoptic1 is updated only when a status object exists, but the operator text below is
        ' refreshed on every event.
        If Not Butler.SystemStatus Is Nothing Then
            Dim T As SMSBxx2.SystemStatusClass = Butler.SystemStatus
            Synoptic1.Set_DateTime = T.DateTime
            Synoptic1.Set_Inputs_Status = T.DigitalInputsStatus
            Synoptic1.Set_Relays_Status = T.RelaysStatus
            Synoptic1.Set_Simbol_Sim_Visible = T.SimStatus
            Synoptic1.Set_Service = T.ServiceStatus
            Synoptic1.Set_Signal = T.SignalStatus
            Synoptic1.Set_Simbol_Alert_Visible = T.AlertStatus
            Synoptic1.Set_Simbol_Sms_Visible = T.SmsStatus
            Synoptic1.Set_Simbol_Wait_Visible = False
            Synoptic1.Set_Analog_Input1_Value(T.Ch1_value, T.Ch1_precision, T.Ch1_Symbol)
            Synoptic1.Set_Analog_Input2_Value(T.Ch2_value, T.Ch2_precision, T.Ch2_Symbol)

            Dim cr = T.Credit
            ' A credit of "Null" is replaced by a rotating placeholder. Successive events show
            ' "???", "-??", "?-?", "??-" and then start over, so the display visibly moves while
            ' no credit is known.
            If cr = "Null" Then
                Select Case credit_game
                    Case 0 : cr = "???" : credit_game = 1
                    Case 1 : cr = "-??" : credit_game = 2
                    Case 2 : cr = "?-?" : credit_game = 3
                    Case 3 : cr = "??-" : credit_game = 0
                End Select
            End If

            ' The credit is shown as enabled when the first byte of the SIM options block is
            ' greater than zero.
            Synoptic1.Set_Credit((PanelSimOptions1.GET_SIM_OPTIONS()(0) > 0), cr)
        End If
        Synoptic1.cops = Butler.Get_Operator
    End Sub

    ''' <summary>
    ''' This handler runs for both automatic and manual reads. The panels are filled before controls
    ''' are re-enabled, and only the first read after a connection awaits the firmware check with
    ''' the connected Butler.
    ''' </summary>
    Private Async Sub Butler_ReadDataComplete(sender As Object, e As SMSBxx2.ReadDataEventargs) Handles Butler.ReadDataComplete
        ReadFromButler(Butler.ReadBuffer)
        tempeeprom = Butler.ReadBuffer
        frmenabled(True)
        If first_connection Then
            Await firmware_update.CheckForUpdates(Butler)
            first_connection = False
        End If
    End Sub

    ''' <summary>
    ''' Button1 is enabled only when b is True and CheckBox1 is unchecked. CheckBox1_CheckedChanged
    ''' applies the same rule.
    ''' </summary>
    Public Sub frmenabled(b As Boolean)
        ToolStripButton3.Enabled = b
        ToolStripButton4.Enabled = b
        Button1.Enabled = b AndAlso Not CheckBox1.Checked
        Button2.Enabled = b
        Button3.Enabled = b
        Button4.Enabled = b
        Button5.Enabled = b
        ToolStripButton5.Enabled = b
        ToolStripButton6.Enabled = b

        ToolStripButton7.Enabled = b
        ToolStripButton8.Enabled = b
    End Sub

    ''' <summary>
    ''' Builds the device image from the panels. The slot numbers must match ReadFromButler exactly,
    ''' because a saved file and the device both use this layout. Slots 5 to 12, 21, 38 and 56 are
    ''' not touched in either direction.
    ''' </summary>
    Private Function WriteIntoButler() As eeprom
        Dim T As New eeprom()
        ' Scratch block for block 4, which carries both the password and the auto-update flag.
        Dim TArray() As Byte

        T(1) = PanelDigitalInputs1.GET_SETTINGS()
        T(2) = PanelAnalogInputs1.GET_SETTINGS()
        T(3) = PanelDigitalInputs1.GET_SETTINGS2()
        ' ReadFromButler takes the password only from bytes 0 to 3 of block 4, while byte 6 of the
        ' same block carries the Auto update checkbox. These positions must stay apart.
        TArray = myControls.ByteConversion.AsciiToBytes(PanelUsers1.GET_PASSWORD, eeprom.BlockSize)
        ' Byte 6 is set to 1 or 0, and ReadFromButler treats any non-zero value as checked.
        If (CheckBox1.Checked) Then
            TArray(6) = &H1
        Else
            TArray(6) = &H0
        End If
        T(4) = TArray
        T(13) = PanelUsers1.GET_USER1
        T(14) = PanelUsers1.GET_USER2()
        T(15) = PanelUsers1.GET_USER3()
        T(16) = PanelUsers1.GET_USER4()
        T(17) = PanelUsers1.GET_USER5()
        T(18) = PanelUsers1.GET_USER6()
        T(19) = PanelUsers1.GET_USER7()
        T(20) = PanelUsers1.GET_USER8()

        ' Blocks 22 to 29 hold the closed-state texts and 30 to 37 the open-state texts for
        ' digital inputs 0 to 7.
        T(22) = PanelDigitalInputs1.SMS_CLOSED(0)
        T(23) = PanelDigitalInputs1.SMS_CLOSED(1)
        T(24) = PanelDigitalInputs1.SMS_CLOSED(2)
        T(25) = PanelDigitalInputs1.SMS_CLOSED(3)
        T(26) = PanelDigitalInputs1.SMS_CLOSED(4)
        T(27) = PanelDigitalInputs1.SMS_CLOSED(5)
        T(28) = PanelDigitalInputs1.SMS_CLOSED(6)
        T(29) = PanelDigitalInputs1.SMS_CLOSED(7)
        T(30) = PanelDigitalInputs1.SMS_OPEN(0)
        T(31) = PanelDigitalInputs1.SMS_OPEN(1)
        T(32) = PanelDigitalInputs1.SMS_OPEN(2)
        T(33) = PanelDigitalInputs1.SMS_OPEN(3)
        T(34) = PanelDigitalInputs1.SMS_OPEN(4)
        T(35) = PanelDigitalInputs1.SMS_OPEN(5)
        T(36) = PanelDigitalInputs1.SMS_OPEN(6)
        T(37) = PanelDigitalInputs1.SMS_OPEN(7)

        T(39) = PanelAnalogInputs1.GET_INPUT1_SMS_HIGH
        T(40) = PanelAnalogInputs1.GET_INPUT1_SMS_LOW
        T(41) = PanelAnalogInputs1.GET_INPUT2_SMS_HIGH
        T(42) = PanelAnalogInputs1.GET_INPUT2_SMS_LOW

        T(43) = PanelOutputs1.GET_OUTPUT1_OPEN
        T(44) = PanelOutputs1.GET_OUTPUT1_CLOSE
        T(45) = PanelOutputs1.GET_OUTPUT2_OPEN
        T(46) = PanelOutputs1.GET_OUTPUT2_CLOSE
        T(47) = PanelOutputs1.GET_OUTPUT3_OPEN
        T(48) = PanelOutputs1.GET_OUTPUT3_CLOSE
        T(49) = PanelOutputs1.GET_OUTPUT4_OPEN
        T(50) = PanelOutputs1.GET_OUTPUT4_CLOSE
        T(51) = PanelOutputs1.GET_OUTPUTS_CMD_OFF
        T(52) = PanelOutputs1.GET_OUTPUTS_CMD_ON

        T(53) = PanelPowerfail1.GET_SETTINGS
        T(54) = PanelPowerfail1.GET_POWER_FAIL_SMS
        T(55) = PanelPowerfail1.GET_POWER_UP_SMS

        T(57) = PanelSimOptions1.GET_SIM_OPTIONS
        T(58) = PanelPeriodic1.GET_SETTINGS
        ' The sender text is padded or cut to one block by AsciiToBytes, and ReadFromButler
        ' converts it back with BytesToAscii.
        T(59) = myControls.ByteConversion.AsciiToBytes(PanelSimOptions1.GetSender, eeprom.BlockSize)
        T(60) = PanelRing1.GET_SETTINGS
        ' Ring users fill consecutive blocks from 61 onward, one block per entry. ReadFromButler
        ' always reads 300 of them, blocks 61 to 360.
        Dim Idx As Integer = 0
        For Each B() As Byte In PanelRing1.GET_USERS
            T(61 + Idx) = B
            Idx += 1
        Next

        Return T
    End Function

    ''' <summary>
    ''' This is the one path that loads an image into the UI, used both after a device read and
    ''' after a file load. Each panel's setter receives the block or blocks that WriteIntoButler
    ''' fills for it.
    ''' </summary>
    Private Sub ReadFromButler(eep As eeprom)
        PanelDigitalInputs1.SET_SETTINGS(eep(1))
        PanelAnalogInputs1.SET_SETTINGS(eep(2))
        PanelDigitalInputs1.SET_SETTINGS2(eep(3))

        ' The password is always rebuilt from exactly four bytes of block 4, one Chr per byte. Any
        ' trailing bytes, and byte 6 in particular, are not part of it.
        Dim sr = Chr(eep(4)(0)) & Chr(eep(4)(1)) & Chr(eep(4)(2)) & Chr(eep(4)(3))
        PanelUsers1.SET_PASSWORD(sr)

        If (eep(4)(6) > 0) Then
            CheckBox1.Checked = True
        Else
            CheckBox1.Checked = False
        End If

        PanelUsers1.SET_USER1(eep(13))
        PanelUsers1.SET_USER2(eep(14))
        PanelUsers1.SET_USER3(eep(15))
        PanelUsers1.SET_USER4(eep(16))
        PanelUsers1.SET_USER5(eep(17))
        PanelUsers1.SET_USER6(eep(18))
        PanelUsers1.SET_USER7(eep(19))
        PanelUsers1.SET_USER8(eep(20))

        PanelDigitalInputs1.SMS_CLOSED(0) = eep(22)
        PanelDigitalInputs1.SMS_CLOSED(1) = eep(23)
        PanelDigitalInputs1.SMS_CLOSED(2) = eep(24)
        PanelDigitalInputs1.SMS_CLOSED(3) = eep(25)
        PanelDigitalInputs1.SMS_CLOSED(4) = eep(26)
        PanelDigitalInputs1.SMS_CLOSED(5) = eep(27)
        PanelDigitalInputs1.SMS_CLOSED(6) = eep(28)
        PanelDigitalInputs1.SMS_CLOSED(7) = eep(29)
        PanelDigitalInputs1.SMS_OPEN(0) = eep(30)
        PanelDigitalInputs1.SMS_OPEN(1) = eep(31)
        PanelDigitalInputs1.SMS_OPEN(2) = eep(32)
        PanelDigitalInputs1.SMS_OPEN(3) = eep(33)
        PanelDigitalInputs1.SMS_OPEN(4) = eep(34)
        PanelDigitalInputs1.SMS_OPEN(5) = eep(35)
        PanelDigitalInputs1.SMS_OPEN(6) = eep(36)
        PanelDigitalInputs1.SMS_OPEN(7) = eep(37)

        PanelAnalogInputs1.SET_INPUT1_SMS_HIGH(eep(39))
        PanelAnalogInputs1.SET_INPUT1_SMS_LOW(eep(40))
        PanelAnalogInputs1.SET_INPUT2_SMS_HIGH(eep(41))
        PanelAnalogInputs1.SET_INPUT2_SMS_LOW(eep(42))

        PanelOutputs1.SET_OUTPUT1_OPEN(eep(43))
        PanelOutputs1.SET_OUTPUT1_CLOSE(eep(44))
        PanelOutputs1.SET_OUTPUT2_OPEN(eep(45))
        PanelOutputs1.SET_OUTPUT2_CLOSE(eep(46))
        PanelOutputs1.SET_OUTPUT3_OPEN(eep(47))
        PanelOutputs1.SET_OUTPUT3_CLOSE(eep(48))
        PanelOutputs1.SET_OUTPUT4_OPEN(eep(49))
        PanelOutputs1.SET_OUTPUT4_CLOSE(eep(50))
        PanelOutputs1.SET_OUTPUTS_CMD_OFF(eep(51))
        PanelOutputs1.SET_OUTPUTS_CMD_ON(eep(52))

        PanelPowerfail1.SET_SETTINGS(eep(53))
        PanelPowerfail1.SET_POWER_FAIL_SMS(eep(54))
        PanelPowerfail1.SET_POWER_UP_SMS(eep(55))

        PanelSimOptions1.SET_SIM_OPTION(eep(57))
        PanelPeriodic1.SET_SETTINGS(eep(58))

        PanelSimOptions1.GetSender = myControls.ByteConversion.BytesToAscii(eep(59))
        PanelRing1.SET_SETTINGS(eep(60))

        ' The list is cleared first, then all 300 entries from blocks 61 to 360 are fed in one by
        ' one, and the list is built only after the last one.
        PanelRing1.CLEAR_USERS()
        For Idx As Integer = 0 To 299
            PanelRing1.SET_USER(eep(61 + Idx))
        Next
        PanelRing1.POPOLATE_USERS()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Butler.UpdateSystemClock()
    End Sub

    ''' <summary>
    ''' Controls are disabled before the write, and the two panels validate their data before the
    ''' image is built, so the image carries the validated values.
    ''' </summary>
    Private Sub ToolStripButton4_Click(sender As Object, e As EventArgs) Handles ToolStripButton4.Click
        frmenabled(False)

        PanelDigitalInputs1.ValidateData()
        PanelAnalogInputs1.ValidateData()
        Butler.WriteBuffer = WriteIntoButler()
        Butler.WriteEepromFull()
    End Sub

    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        frmenabled(False)
        Butler.ReadEepromFull()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Buttons 2 to 5 toggle relays 1 to 4 in order.
        If Butler IsNot Nothing Then Butler.ToggleRelay(1)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If Butler IsNot Nothing Then Butler.ToggleRelay(2)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If Butler IsNot Nothing Then Butler.ToggleRelay(3)
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        If Butler IsNot Nothing Then Butler.ToggleRelay(4)
    End Sub

    Private Sub FactoryResetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FactoryResetToolStripMenuItem.Click
        ' Only an explicit Yes triggers the reset; No and Cancel both do nothing.
        If MsgBox(Rsxlng.GetString("systr9"), MsgBoxStyle.YesNoCancel, Rsxlng.GetString("systr6")) = vbYes Then
            Butler.FactoryReset()
        End If
    End Sub

    Private Sub Butler_DebugReceived(ByVal sender As Object, ByVal e As SMSBxx2.DebugEventargs) Handles Butler.DebugReceived
        Try
            If Me.Visible Then
                ' New debug lines are inserted at the top of the grid, so the newest appears
                ' first. Events arriving while the form is hidden are dropped.
                Me.DataGridView1.Rows.Insert(0, {Now.ToLongTimeString, e.DebugText})
                ToolStripStatusLabel3.Text = "last event: " & Now.ToString("G") & " " & e.DebugText
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub SalvaDatiToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SalvaDatiToolStripMenuItem.Click, ToolStripButton2.Click
        Try
            Using sfd = New SaveFileDialog
                sfd.Filter = "Binary File (*.bin)|*.bin"
                If sfd.ShowDialog = DialogResult.OK Then
                    ' The saved file is the raw byte image built from the current panel values,
                    ' not what was last read from the device.
                    My.Computer.FileSystem.WriteAllBytes(sfd.FileName, WriteIntoButler.bytes, False)
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "ERROR!")
        End Try
    End Sub

    Private Sub CaricaDatiToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CaricaDatiToolStripMenuItem.Click, ToolStripButton1.Click
        Try
            Using ofd = New OpenFileDialog
                ofd.Filter = "Binary File (*.bin)|*.bin"
                If ofd.ShowDialog = DialogResult.OK Then
                    Dim bytes() As Byte = My.Computer.FileSystem.ReadAllBytes(ofd.FileName)
                    ' Only a file of exactly 32768 bytes is loaded, and it goes through
                    ' ReadFromButler. Any other size, for example 32767 bytes, is ignored without
                    ' a message.
                    If bytes.Length = 32768 Then
                        Dim ep As New eeprom
                        ep.bytes = bytes
                        ReadFromButler(ep)
                    End If
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "ERROR!")
        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Holding Ctrl and Shift opens a login dialog instead of the About box. The extra toolbar
        ' buttons are hidden before the dialog is shown, so a cancelled or wrong login leaves them
        ' hidden.
        If My.Computer.Keyboard.CtrlKeyDown And My.Computer.Keyboard.ShiftKeyDown Then
            Using dlg = New LoginForm1
                dlg.UsernameTextBox.ReadOnly = True
                dlg.UsernameTextBox.Text = "Admin"
                dlg.PasswordTextBox.Select()
                ToolStripButton5.Visible = False
                ToolStripButton6.Visible = False
                ToolStripSeparator5.Visible = False
                ToolStripSeparator6.Visible = False
                ToolStripButton7.Visible = False
                ToolStripButton8.Visible = False
                If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    ' The password is compared in lower case. One accepted value shows only
                    ' buttons 5 and 6, and the other also shows the separators and buttons 7 and
                    ' 8.
                    Select Case LCase(dlg.PasswordTextBox.Text)
                        Case "1234"
                            Console.Beep()
                            ToolStripButton5.Visible = True
                            ToolStripButton6.Visible = True
                        Case "matrix"
                            Console.Beep()
                            ToolStripButton5.Visible = True
                            ToolStripButton6.Visible = True
                            ToolStripSeparator5.Visible = True
                            ToolStripSeparator6.Visible = True
                            ToolStripButton7.Visible = True
                            ToolStripButton8.Visible = True
                    End Select

                End If
            End Using
        Else
            Using dlg = New AboutBox1
                dlg.ShowDialog()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' sender is used late-bound as a Button. The border is orange, RGB 242,146,33, while the
    ''' button is enabled and gray otherwise.
    ''' </summary>
    Private Sub Buttons_EnabledChanged(sender As Object, e As EventArgs) Handles Button5.EnabledChanged, Button4.EnabledChanged, Button3.EnabledChanged, Button2.EnabledChanged, Button1.EnabledChanged
        If sender.Enabled Then
            sender.FlatAppearance.BorderColor = Color.FromArgb(242, 146, 33)
        Else
            sender.FlatAppearance.BorderColor = Color.Gray
        End If

    End Sub

    Private Sub ToolStripButton5_Click(sender As Object, e As EventArgs) Handles ToolStripButton5.Click
        Butler.calibratech1()
    End Sub

    Private Sub ToolStripButton6_Click(sender As Object, e As EventArgs) Handles ToolStripButton6.Click
        Butler.calibratech2()
    End Sub

    Private Sub QuickReferenceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuickReferenceToolStripMenuItem.Click
        ' The PDF is looked up next to the executable. If the file is missing nothing happens, and
        ' a launch failure is shown as a message.
        Dim quick_reference As String = My.Application.Info.DirectoryPath & "\QR_SMSB(242)482_V2_v100.pdf"
        If My.Computer.FileSystem.FileExists(quick_reference) Then
            Try
                Process.Start(quick_reference)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub ManualeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ManualeToolStripMenuItem.Click
        Dim manual As String
        ' German, French and Italian have their own manual, and every other language opens the
        ' English one.
        Select Case Me.SetLanguage
            Case myControls.Localizations.languages.de : manual = Application.StartupPath & "\M_SMSB(242)482_V3_v102_de.pdf"
            Case myControls.Localizations.languages.fr : manual = Application.StartupPath & "\M_SMSB(242)482_V3_v102_fr.pdf"
            Case myControls.Localizations.languages.it : manual = Application.StartupPath & "\M_SMSB(242)482_V3_v102_it.pdf"
            Case Else : manual = Application.StartupPath & "\M_SMSB(242)482_V3_v102_en.pdf"
        End Select
        If My.Computer.FileSystem.FileExists(manual) Then
            Try
                Process.Start(manual)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Layout changes are batched between SuspendLayout and ResumeLayout. SMSB242 hides the
    ''' controls for relays 3 and 4, Label4, Label5, Button4 and Button5, and every other model
    ''' shows them. Loading and saving are enabled here, so they become available once a model is
    ''' chosen.
    ''' </summary>
    Private Sub ImpostaModello(ByVal modello As Modelli)
        Me.SuspendLayout()
        Synoptic1.Set_Model = modello
        PanelDigitalInputs1.Model = modello
        PanelOutputs1.Model = modello
        CaricaDatiToolStripMenuItem.Enabled = True
        SalvaDatiToolStripMenuItem.Enabled = True
        PanelAnalogInputs1.Model = modello
        PanelRing1.Model = modello
        If modello = Modelli.SMSB242 Then
            Label4.Visible = False
            Label5.Visible = False
            Button4.Visible = False
            Button5.Visible = False
        Else
            Label4.Visible = True
            Label5.Visible = True
            Button4.Visible = True
            Button5.Visible = True
        End If
        Me.ResumeLayout()
        Me.Update()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Offline choice of the SMSB482 layout without a connected device.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        PanelloFronte.Visible = False
        ToolStrip1.Visible = True
        ImpostaModello(Modelli.SMSB482)
    End Sub

    ''' <summary>
    ''' Offline choice of the SMSB242 layout without a connected device.
    ''' </summary>
    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        PanelloFronte.Visible = False
        ToolStrip1.Visible = True
        ImpostaModello(Modelli.SMSB242)
    End Sub

    ''' <summary>
    ''' The model links are shown only while offline mode is checked. Either way the form returns to
    ''' the front panel with the toolbar hidden.
    ''' </summary>
    Private Sub OfflineToolStripMenuItem_CheckedChanged(sender As Object, e As EventArgs) Handles OfflineToolStripMenuItem.CheckedChanged
        LinkLabel1.Visible = OfflineToolStripMenuItem.Checked
        LinkLabel2.Visible = OfflineToolStripMenuItem.Checked
        PanelloFronte.Visible = True
        ToolStrip1.Visible = False
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        Button1.Enabled = Not CheckBox1.Checked
    End Sub

    ''' <summary>
    ''' The button disables itself after one press. changemode receives 1 when the connected model
    ''' is SMSB242 and 0 for every other model.
    ''' </summary>
    Private Sub ToolStripButton7_Click(sender As Object, e As EventArgs) Handles ToolStripButton7.Click
        ToolStripButton7.Enabled = False
        If Butler.DeviceModel = SMSBxx2.Models.SMSB242 Then
            Butler.changemode(1)
        Else
            Butler.changemode(0)
        End If
    End Sub

    Private Sub ToolStripButton8_Click(sender As Object, e As EventArgs) Handles ToolStripButton8.Click
        ' The bootloader command is sent while the link is open. The link keeps running and finds
        ' the unit again once FlashOffline has written both parts.
        Butler.Bootloader()
        firmware_update.FlashOffline()
    End Sub

    ''' <summary>
    ''' Both closing events close Butler, and the Exit item closes it before calling Close as well.
    ''' </summary>
    Private Async Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Butler IsNot Nothing Then
            Await Task.Run(Butler.Close())
        End If
    End Sub

    Private Async Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Butler IsNot Nothing Then
            Await Task.Run(Butler.Close())
        End If
    End Sub

    Private Async Sub EsciToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EsciToolStripMenuItem.Click
        If Butler IsNot Nothing Then
            Await Task.Run(Butler.Close())
        End If
        Me.Close()
    End Sub

End Class
