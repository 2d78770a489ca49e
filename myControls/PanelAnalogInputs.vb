''' <summary>
''' The two analog channels: for each an alarm above a high threshold and one below a low
''' threshold, each with whether an SMS is sent and its text. Thresholds are in the channel's raw
''' reading, as the unit reports it.
''' Settings (block 2): channel c (0, 1) at byte 8 * c: high alarm SMS (0/1), low alarm SMS (0/1),
''' high threshold (signed word), low threshold (signed word). INPUT1/2_SMS_HIGH/LOW (blocks 39 to
''' 42): the text, bytes 0 to 59.
''' </summary>
Public Class PanelAnalogInputs
    Inherits SettingsPanel

    Private ReadOnly Settings As New SettingsBlock
    Private ReadOnly Texts(3) As SettingsBlock
    Private ReadOnly Thresholds(3) As NumericUpDown

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(4)
        AddRow(grid, Caption("tpstr5"), Nothing, Caption("pnstr08"), Caption("pnstr09"))
        ' Rows in block order: AN1 high, AN1 low, AN2 high, AN2 low.
        For i As Integer = 0 To 3
            Dim c As Integer = i \ 2, low As Integer = i Mod 2
            Texts(i) = New SettingsBlock
            Thresholds(i) = Settings.Bind(Number(Short.MinValue, Short.MaxValue), 8 * c + 2 + 2 * low, 2)
            AddRow(grid, Caption(, If(low = 0, "AN" & (c + 1), "")), Settings.Bind(Flag(If(low = 0, "pnstr06", "pnstr07")), 8 * c + low),
                   Thresholds(i), Texts(i).Bind(SmsField(), 0, SmsLength))
        Next
        Controls.Add(grid)
        AutoScroll = True
    End Sub

    ''' <summary>
    ''' Both models have the same two channels.
    ''' </summary>
    Public Property Model As Integer

    Public Function GET_SETTINGS() As Byte()
        Return Settings.Bytes
    End Function

    Public Sub SET_SETTINGS(b As Byte())
        Settings.Bytes = b
    End Sub

    ''' <summary>
    ''' A threshold typed beyond its range is brought into it, and a low threshold above the high
    ''' one of its channel is lowered to it.
    ''' </summary>
    Public Sub ValidateData()
        For Each t As NumericUpDown In Thresholds
            Correct(t)
        Next
        For c As Integer = 0 To 2 Step 2
            If Thresholds(c + 1).Value > Thresholds(c).Value Then Thresholds(c + 1).Value = Thresholds(c).Value
        Next
    End Sub

    Public Function GET_INPUT1_SMS_HIGH() As Byte()
        Return Texts(0).Bytes
    End Function

    Public Sub SET_INPUT1_SMS_HIGH(b As Byte())
        Texts(0).Bytes = b
    End Sub

    Public Function GET_INPUT1_SMS_LOW() As Byte()
        Return Texts(1).Bytes
    End Function

    Public Sub SET_INPUT1_SMS_LOW(b As Byte())
        Texts(1).Bytes = b
    End Sub

    Public Function GET_INPUT2_SMS_HIGH() As Byte()
        Return Texts(2).Bytes
    End Function

    Public Sub SET_INPUT2_SMS_HIGH(b As Byte())
        Texts(2).Bytes = b
    End Sub

    Public Function GET_INPUT2_SMS_LOW() As Byte()
        Return Texts(3).Bytes
    End Function

    Public Sub SET_INPUT2_SMS_LOW(b As Byte())
        Texts(3).Bytes = b
    End Sub
End Class
