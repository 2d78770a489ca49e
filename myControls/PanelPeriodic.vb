''' <summary>
''' The periodic status SMS: whether it is sent, every how many days and at what time of day.
''' Settings (block 58): periodic SMS (0/1), every n days (1 to 255), hour (0 to 23), minute
''' (0 to 59).
''' </summary>
Public Class PanelPeriodic
    Inherits SettingsPanel

    Private ReadOnly Settings As New SettingsBlock

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(3)
        AddRow(grid, Settings.Bind(Flag("pnstr14"), 0))
        AddRow(grid, Caption("pnstr15"), Settings.Bind(Number(1, 255), 1))
        AddRow(grid, Caption("pnstr16"), Settings.Bind(Number(0, 23), 2), Settings.Bind(Number(0, 59), 3))
        Controls.Add(grid)
    End Sub

    Public Function GET_SETTINGS() As Byte()
        Return Settings.Bytes
    End Function

    Public Sub SET_SETTINGS(b As Byte())
        Settings.Bytes = b
    End Sub
End Class
