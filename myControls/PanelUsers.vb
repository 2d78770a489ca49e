''' <summary>
''' The unit's password and its eight users, each with phone number, name and whether alarm SMS
''' are sent to it.
''' PASSWORD: four characters (Form1 keeps them in bytes 0 to 3 of block 4). USERn (blocks 13 to
''' 20): phone number (bytes 0 to 19), name (bytes 20 to 39), alarm SMS (byte 40, 0/1).
''' </summary>
Public Class PanelUsers
    Inherits SettingsPanel

    Private ReadOnly Password As TextBox = TextField(4, 60)
    Private ReadOnly Users(7) As SettingsBlock

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(4)
        AddRow(grid, Caption("pnstr20"), Password)
        AddRow(grid, Caption("tpstr3"), Caption("pnstr18"), Caption("pnstr19"), Caption("pnstr21"))
        For i As Integer = 0 To 7
            Users(i) = New SettingsBlock
            AddRow(grid, Caption(, CStr(i + 1)), Users(i).Bind(TextField(20), 0, 20), Users(i).Bind(TextField(20, 200), 20, 20), Users(i).Bind(Flag(), 40))
        Next
        Controls.Add(grid)
        AutoScroll = True
    End Sub

    Public Function GET_PASSWORD() As String
        Return Password.Text
    End Function

    ''' <summary>
    ''' The four characters as Form1 reads them from the block: a zero byte ends the password.
    ''' </summary>
    Public Sub SET_PASSWORD(b As String)
        Password.Text = b.Split(Chr(0))(0)
    End Sub

    Public Function GET_USER1() As Byte()
        Return Users(0).Bytes
    End Function

    Public Sub SET_USER1(b As Byte())
        Users(0).Bytes = b
    End Sub

    Public Function GET_USER2() As Byte()
        Return Users(1).Bytes
    End Function

    Public Sub SET_USER2(b As Byte())
        Users(1).Bytes = b
    End Sub

    Public Function GET_USER3() As Byte()
        Return Users(2).Bytes
    End Function

    Public Sub SET_USER3(b As Byte())
        Users(2).Bytes = b
    End Sub

    Public Function GET_USER4() As Byte()
        Return Users(3).Bytes
    End Function

    Public Sub SET_USER4(b As Byte())
        Users(3).Bytes = b
    End Sub

    Public Function GET_USER5() As Byte()
        Return Users(4).Bytes
    End Function

    Public Sub SET_USER5(b As Byte())
        Users(4).Bytes = b
    End Sub

    Public Function GET_USER6() As Byte()
        Return Users(5).Bytes
    End Function

    Public Sub SET_USER6(b As Byte())
        Users(5).Bytes = b
    End Sub

    Public Function GET_USER7() As Byte()
        Return Users(6).Bytes
    End Function

    Public Sub SET_USER7(b As Byte())
        Users(6).Bytes = b
    End Sub

    Public Function GET_USER8() As Byte()
        Return Users(7).Bytes
    End Function

    Public Sub SET_USER8(b As Byte())
        Users(7).Bytes = b
    End Sub
End Class
