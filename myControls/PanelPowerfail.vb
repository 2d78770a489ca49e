''' <summary>
''' The SMS sent when the mains power fails and when it comes back, with their texts, and how long
''' the power must be off before the power-fail SMS is sent.
''' Settings (block 53): power-fail SMS (0/1), power-up SMS (0/1), delay in seconds (word, 0 to
''' 3600). POWER_FAIL_SMS, POWER_UP_SMS (blocks 54, 55): the text, bytes 0 to 59.
''' </summary>
Public Class PanelPowerfail
    Inherits SettingsPanel

    Private ReadOnly Settings As New SettingsBlock, FailText As New SettingsBlock, UpText As New SettingsBlock

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(2)
        AddRow(grid, Settings.Bind(Flag("pnstr12"), 0), FailText.Bind(SmsField(), 0, SmsLength))
        AddRow(grid, Settings.Bind(Flag("pnstr13"), 1), UpText.Bind(SmsField(), 0, SmsLength))
        AddRow(grid, Caption("pnstr04"), Settings.Bind(Number(0, 3600), 2, 2))
        Controls.Add(grid)
        AutoScroll = True
    End Sub

    Public Function GET_SETTINGS() As Byte()
        Return Settings.Bytes
    End Function

    Public Sub SET_SETTINGS(b As Byte())
        Settings.Bytes = b
    End Sub

    Public Function GET_POWER_FAIL_SMS() As Byte()
        Return FailText.Bytes
    End Function

    Public Sub SET_POWER_FAIL_SMS(b As Byte())
        FailText.Bytes = b
    End Sub

    Public Function GET_POWER_UP_SMS() As Byte()
        Return UpText.Bytes
    End Function

    Public Sub SET_POWER_UP_SMS(b As Byte())
        UpText.Bytes = b
    End Sub
End Class
