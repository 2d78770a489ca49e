''' <summary>
''' The SIM's credit check: whether the unit asks for the credit and shows it, the number and text
''' of the request, and the sender of the SMS that answers it.
''' SIM_OPTIONS (block 57): credit check (0/1, above zero = credit shown), request number (bytes 1
''' to 20), request text (bytes 21 to 40). GetSender is the text Form1 keeps in block 59.
''' </summary>
Public Class PanelSimOptions
    Inherits SettingsPanel

    Private ReadOnly Options As New SettingsBlock
    Private ReadOnly Sender As TextBox = TextField(20)

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(2)
        AddRow(grid, Options.Bind(Flag("pnstr22"), 0))
        AddRow(grid, Caption("pnstr23"), Options.Bind(TextField(20), 1, 20))
        AddRow(grid, Caption("pnstr24"), Options.Bind(TextField(20), 21, 20))
        AddRow(grid, Caption("pnstr25"), Sender)
        Controls.Add(grid)
    End Sub

    Public Function GET_SIM_OPTIONS() As Byte()
        Return Options.Bytes
    End Function

    Public Sub SET_SIM_OPTION(b As Byte())
        Options.Bytes = b
    End Sub

    Public Property GetSender As String
        Get
            Return Sender.Text
        End Get
        Set(value As String)
            Sender.Text = value
        End Set
    End Property
End Class
