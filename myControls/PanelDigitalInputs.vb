''' <summary>
''' The digital inputs: for each input an SMS when it closes and one when it opens, each with its
''' text, the delay before a change counts, and whether the users are called. The SMSB242 (model
''' 0) has inputs 1 to 4, the SMSB482 inputs 1 to 8.
''' Settings (block 1): input i (0 to 7) at byte 4 * i: SMS when closed (0/1), SMS when open
''' (0/1), delay in seconds (word, 0 to 3600). Settings2 (block 3): byte i, call the users when
''' input i changes (0/1). SMS_CLOSED(i), SMS_OPEN(i) (blocks 22 to 37): the text, bytes 0 to 59.
''' </summary>
Public Class PanelDigitalInputs
    Inherits SettingsPanel

    Private ReadOnly Settings As New SettingsBlock, Settings2 As New SettingsBlock
    Private ReadOnly Closed(7) As SettingsBlock, Opened(7) As SettingsBlock
    Private ReadOnly Delays(7) As NumericUpDown
    Private ReadOnly Rows As Control()() = New Control(7)() {}
    Private modelValue As Integer

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(7)
        Dim header As Control() = AddRow(grid, Caption("pnstr01"), Caption("pnstr02"), Nothing, Caption("pnstr03"), Nothing, Caption("pnstr04"), Caption("pnstr05"))
        grid.SetColumnSpan(header(1), 2)
        grid.SetColumnSpan(header(3), 2)
        For i As Integer = 0 To 7
            Closed(i) = New SettingsBlock
            Opened(i) = New SettingsBlock
            Delays(i) = Settings.Bind(Number(0, 3600), 4 * i + 2, 2)
            Rows(i) = AddRow(grid, Caption(, CStr(i + 1)), Settings.Bind(Flag(), 4 * i), Closed(i).Bind(SmsField(200), 0, SmsLength),
                             Settings.Bind(Flag(), 4 * i + 1), Opened(i).Bind(SmsField(200), 0, SmsLength), Delays(i), Settings2.Bind(Flag(), i))
        Next
        Controls.Add(grid)
        AutoScroll = True
        Model = 0
    End Sub

    ''' <summary>
    ''' 0 is the SMSB242, which shows inputs 1 to 4; any other model shows all 8.
    ''' </summary>
    Public Property Model As Integer
        Get
            Return modelValue
        End Get
        Set(value As Integer)
            modelValue = value
            For i As Integer = 4 To 7
                ShowRow(Rows(i), value <> 0)
            Next
        End Set
    End Property

    Public Function GET_SETTINGS() As Byte()
        Return Settings.Bytes
    End Function

    Public Sub SET_SETTINGS(b As Byte())
        Settings.Bytes = b
    End Sub

    Public Function GET_SETTINGS2() As Byte()
        Return Settings2.Bytes
    End Function

    Public Sub SET_SETTINGS2(b As Byte())
        Settings2.Bytes = b
    End Sub

    Public Property SMS_CLOSED(i As Integer) As Byte()
        Get
            Return Closed(i).Bytes
        End Get
        Set(v As Byte())
            Closed(i).Bytes = v
        End Set
    End Property

    Public Property SMS_OPEN(i As Integer) As Byte()
        Get
            Return Opened(i).Bytes
        End Get
        Set(v As Byte())
            Opened(i).Bytes = v
        End Set
    End Property

    ''' <summary>
    ''' A delay typed beyond its range is brought into it.
    ''' </summary>
    Public Sub ValidateData()
        For Each d As NumericUpDown In Delays
            Correct(d)
        Next
    End Sub
End Class
