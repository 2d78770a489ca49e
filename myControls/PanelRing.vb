''' <summary>
''' Ring mode: a call from a listed number switches the chosen relays, for a pulse of the given
''' length. The list holds up to 300 users, each a phone number and a name. The SMSB242 (model 0)
''' has relays 1 and 2, the SMSB482 relays 1 to 4.
''' Settings (block 60): ring mode (0/1), relays 1 to 4 switched (bytes 1 to 4, 0/1), pulse in
''' seconds (word at byte 5, 0 to 3600). Each user (blocks 61 to 360): phone number (bytes 0 to
''' 19), name (bytes 20 to 39); a slot with nothing in it is empty.
''' </summary>
Public Class PanelRing
    Inherits SettingsPanel

    Private Const MaxUsers As Integer = 300
    Private ReadOnly Settings As New SettingsBlock
    Private ReadOnly Relays(3) As CheckBox
    Private ReadOnly Users As New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.White, .RowHeadersWidth = 24,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly Pending As New List(Of Byte())
    Private modelValue As Integer

    Public Sub New()
        Dim grid As TableLayoutPanel = Table(6)
        grid.Dock = DockStyle.Top
        AddRow(grid, Settings.Bind(Flag("tpstr7"), 0))
        For i As Integer = 0 To 3
            Relays(i) = Settings.Bind(Flag(), i + 1)
            Relays(i).Text = CStr(i + 1)
        Next
        AddRow(grid, Caption("tpstr6"), Relays(0), Relays(1), Relays(2), Relays(3))
        AddRow(grid, Caption("pnstr17"), Settings.Bind(Number(0, 3600), 5, 2))
        For Each key As String In {"pnstr18", "pnstr19"}
            Users.Columns.Add(New DataGridViewTextBoxColumn With {.Name = key, .MaxInputLength = 20})
        Next
        AddHandler Users.RowsAdded, AddressOf LimitUsers
        AddHandler Users.RowsRemoved, AddressOf LimitUsers
        Controls.Add(Users)
        Controls.Add(grid)
        Model = 0
    End Sub

    ''' <summary>
    ''' A new user can be typed in only while the list holds fewer than 300.
    ''' </summary>
    Private Sub LimitUsers(sender As Object, e As EventArgs)
        Users.AllowUserToAddRows = Users.Rows.Count - If(Users.AllowUserToAddRows, 1, 0) < MaxUsers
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
            Relays(2).Visible = value <> 0
            Relays(3).Visible = value <> 0
        End Set
    End Property

    Public Function GET_SETTINGS() As Byte()
        Return Settings.Bytes
    End Function

    Public Sub SET_SETTINGS(b As Byte())
        Settings.Bytes = b
    End Sub

    Public Sub CLEAR_USERS()
        Pending.Clear()
        Users.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Takes one slot; an empty one is left out. POPOLATE_USERS lists what was taken.
    ''' </summary>
    Public Sub SET_USER(b As Byte())
        If b.Any(Function(x) x <> 0) Then Pending.Add(b.Clone())
    End Sub

    Public Sub POPOLATE_USERS()
        For Each b As Byte() In Pending
            Users.Rows(Users.Rows.Add(SettingsBlock.ReadText(b, 0, 20), SettingsBlock.ReadText(b, 20, 20))).Tag = b
        Next
        Pending.Clear()
    End Sub

    ''' <summary>
    ''' The listed users in order, each its slot as taken with the edited number and name written
    ''' over it; a user with nothing left in it is left out.
    ''' </summary>
    Public Function GET_USERS() As List(Of Byte())
        Dim filled As New List(Of Byte())
        For Each row As DataGridViewRow In Users.Rows
            If row.IsNewRow Then Continue For
            Dim b As Byte() = If(row.Tag, New Byte(63) {})
            b = b.Clone()
            For c As Integer = 0 To 1
                Dim text As String = CStr(row.Cells(c).Value)
                If text <> SettingsBlock.ReadText(b, 20 * c, 20) Then SettingsBlock.WriteText(b, 20 * c, 20, text)
            Next
            If b.Any(Function(x) x <> 0) Then filled.Add(b)
        Next
        Return filled
    End Function
End Class
