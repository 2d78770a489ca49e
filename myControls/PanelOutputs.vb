''' <summary>
''' The relay outputs: for each relay the SMS sent when it closes and when it opens, and the two
''' command words that switch a relay off and on by SMS. The SMSB242 (model 0) has relays 1 and 2,
''' the SMSB482 relays 1 to 4.
''' OUTPUTn_OPEN, OUTPUTn_CLOSE (blocks 43 to 50): the text, bytes 0 to 59. OUTPUTS_CMD_OFF,
''' OUTPUTS_CMD_ON (blocks 51, 52): the word, bytes 0 to 19.
''' </summary>
Public Class PanelOutputs
    Inherits SettingsPanel

    Private ReadOnly Opened(3) As SettingsBlock, Closed(3) As SettingsBlock
    Private ReadOnly CommandOff As New SettingsBlock, CommandOn As New SettingsBlock
    Private ReadOnly Rows As Control()() = New Control(3)() {}
    Private modelValue As Integer

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(3)
        AddRow(grid, Caption("tpstr6"), Caption("pnstr02"), Caption("pnstr03"))
        For i As Integer = 0 To 3
            Opened(i) = New SettingsBlock
            Closed(i) = New SettingsBlock
            Rows(i) = AddRow(grid, Caption(, CStr(i + 1)), Closed(i).Bind(SmsField(300), 0, SmsLength), Opened(i).Bind(SmsField(300), 0, SmsLength))
        Next
        AddRow(grid, Caption("pnstr10"), CommandOff.Bind(TextField(20), 0, 20))
        AddRow(grid, Caption("pnstr11"), CommandOn.Bind(TextField(20), 0, 20))
        Controls.Add(grid)
        AutoScroll = True
        Model = 0
    End Sub

    ''' <summary>
    ''' 0 is the SMSB242, which shows relays 1 and 2; any other model shows all 4.
    ''' </summary>
    Public Property Model As Integer
        Get
            Return modelValue
        End Get
        Set(value As Integer)
            modelValue = value
            ShowRow(Rows(2), value <> 0)
            ShowRow(Rows(3), value <> 0)
        End Set
    End Property

    Public Function GET_OUTPUT1_OPEN() As Byte()
        Return Opened(0).Bytes
    End Function

    Public Sub SET_OUTPUT1_OPEN(b As Byte())
        Opened(0).Bytes = b
    End Sub

    Public Function GET_OUTPUT1_CLOSE() As Byte()
        Return Closed(0).Bytes
    End Function

    Public Sub SET_OUTPUT1_CLOSE(b As Byte())
        Closed(0).Bytes = b
    End Sub

    Public Function GET_OUTPUT2_OPEN() As Byte()
        Return Opened(1).Bytes
    End Function

    Public Sub SET_OUTPUT2_OPEN(b As Byte())
        Opened(1).Bytes = b
    End Sub

    Public Function GET_OUTPUT2_CLOSE() As Byte()
        Return Closed(1).Bytes
    End Function

    Public Sub SET_OUTPUT2_CLOSE(b As Byte())
        Closed(1).Bytes = b
    End Sub

    Public Function GET_OUTPUT3_OPEN() As Byte()
        Return Opened(2).Bytes
    End Function

    Public Sub SET_OUTPUT3_OPEN(b As Byte())
        Opened(2).Bytes = b
    End Sub

    Public Function GET_OUTPUT3_CLOSE() As Byte()
        Return Closed(2).Bytes
    End Function

    Public Sub SET_OUTPUT3_CLOSE(b As Byte())
        Closed(2).Bytes = b
    End Sub

    Public Function GET_OUTPUT4_OPEN() As Byte()
        Return Opened(3).Bytes
    End Function

    Public Sub SET_OUTPUT4_OPEN(b As Byte())
        Opened(3).Bytes = b
    End Sub

    Public Function GET_OUTPUT4_CLOSE() As Byte()
        Return Closed(3).Bytes
    End Function

    Public Sub SET_OUTPUT4_CLOSE(b As Byte())
        Closed(3).Bytes = b
    End Sub

    Public Function GET_OUTPUTS_CMD_OFF() As Byte()
        Return CommandOff.Bytes
    End Function

    Public Sub SET_OUTPUTS_CMD_OFF(b As Byte())
        CommandOff.Bytes = b
    End Sub

    Public Function GET_OUTPUTS_CMD_ON() As Byte()
        Return CommandOn.Bytes
    End Function

    Public Sub SET_OUTPUTS_CMD_ON(b As Byte())
        CommandOn.Bytes = b
    End Sub
End Class
