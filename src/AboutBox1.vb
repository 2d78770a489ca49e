''' <summary>
''' Shows the program's name, version and description from My.Application.Info.
''' </summary>
Public Class AboutBox1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because DialogResult is set, clicking OK closes the dialog with no handler. The anchor keeps
    ''' the button at the bottom right.
    ''' </summary>
    Friend WithEvents OKButton As New Button With {.Text = "&OK", .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.OK}

    Public Sub New()
        Dim info = My.Application.Info
        Dim table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(9), .ColumnCount = 1}
        Me.Text = String.Format("About {0}", info.Title)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(396, 160)
        Me.AcceptButton = OKButton
        For Each line As String In {info.ProductName, String.Format("Version {0}", info.Version.ToString), info.Description}
            ' The table has one column, so the labels stack as name, version, description. A
            ' MaximumSize height of 0 lets AutoSize labels wrap at 370 px instead of widening past
            ' the 396 px client.
            table.Controls.Add(New Label With {.Text = line, .AutoSize = True, .MaximumSize = New Size(370, 0), .Margin = New Padding(3, 6, 3, 0)})
        Next
        ' OK is added after the labels, so it lands in the row below them.
        table.Controls.Add(OKButton)
        Me.Controls.Add(table)
    End Sub
End Class
