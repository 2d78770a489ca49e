''' <summary>
''' A 64-byte block of the unit's EEPROM shown in a panel's controls. Setting Bytes keeps the block
''' and shows each bound field; getting it gives the kept block with only the fields the user
''' changed written over it, so bytes no control shows, and values a control cannot show, come
''' back unchanged.
''' </summary>
Friend Class SettingsBlock
    Private Structure Field
        Dim Control As Control, Offset As Integer, Size As Integer
    End Structure

    Private kept(63) As Byte
    Private ReadOnly fields As New List(Of Field)

    ''' <summary>
    ''' A check box is one byte (above zero = ticked); a number is one byte, or with size 2 a word
    ''' high byte first, signed when its minimum is below zero; a text box is size bytes of ASCII.
    ''' </summary>
    Public Function Bind(Of T As Control)(control As T, offset As Integer, Optional size As Integer = 1) As T
        fields.Add(New Field With {.Control = control, .Offset = offset, .Size = size})
        Return control
    End Function

    Public Property Bytes As Byte()
        Get
            Dim block As Byte() = kept.Clone()
            For Each f As Field In fields
                If Not Equals(Value(f.Control), Decode(f, kept)) Then Encode(f, block)
            Next
            Return block
        End Get
        Set(value As Byte())
            kept = New Byte(63) {}
            Array.Copy(value, kept, Math.Min(value.Length, kept.Length))
            For Each f As Field In fields
                Show(f.Control, Decode(f, kept))
            Next
        End Set
    End Property

    ''' <summary>
    ''' A number is what its box shows: Mono's NumericUpDown can miss a one-key entry in Value.
    ''' </summary>
    Private Shared Function Value(control As Control) As Object
        If TypeOf control Is CheckBox Then Return DirectCast(control, CheckBox).Checked
        If TypeOf control Is NumericUpDown Then
            Correct(control)
            Return DirectCast(control, NumericUpDown).Value
        End If
        Return control.Text
    End Function

    Private Shared Sub Show(control As Control, value As Object)
        If TypeOf control Is CheckBox Then
            DirectCast(control, CheckBox).Checked = value
        ElseIf TypeOf control Is NumericUpDown Then
            DirectCast(control, NumericUpDown).Value = value
        Else
            control.Text = value
        End If
    End Sub

    ''' <summary>
    ''' What the field's control shows for a block; a number is brought into the control's range.
    ''' </summary>
    Private Shared Function Decode(f As Field, block As Byte()) As Object
        If TypeOf f.Control Is CheckBox Then Return block(f.Offset) > 0
        If TypeOf f.Control Is NumericUpDown Then
            Dim n As NumericUpDown = f.Control
            Dim v As Decimal = block(f.Offset)
            If f.Size = 2 Then v = If(n.Minimum < 0, BytesToSignedWord(block(f.Offset), block(f.Offset + 1)), v * 256 + block(f.Offset + 1))
            Return Math.Min(n.Maximum, Math.Max(n.Minimum, v))
        End If
        Return ReadText(block, f.Offset, f.Size)
    End Function

    Private Shared Sub Encode(f As Field, block As Byte())
        If TypeOf f.Control Is CheckBox Then
            block(f.Offset) = If(DirectCast(f.Control, CheckBox).Checked, 1, 0)
        ElseIf TypeOf f.Control Is NumericUpDown Then
            Dim v As UShort = CInt(DirectCast(f.Control, NumericUpDown).Value) And &HFFFF
            If f.Size = 1 Then
                block(f.Offset) = LowByte(v)
            Else
                block(f.Offset) = HighByte(v)
                block(f.Offset + 1) = LowByte(v)
            End If
        Else
            WriteText(block, f.Offset, f.Size, f.Control.Text)
        End If
    End Sub

    Public Shared Function ReadText(block As Byte(), offset As Integer, size As Integer) As String
        Dim field(size - 1) As Byte
        Array.Copy(block, offset, field, 0, size)
        Return BytesToAscii(field)
    End Function

    ''' <summary>
    ''' The text as ASCII in size bytes from offset: a longer text is cut, the rest is zeros.
    ''' </summary>
    Public Shared Sub WriteText(block As Byte(), offset As Integer, size As Integer, text As String)
        Array.Copy(AsciiToBytes(text, size), 0, block, offset, size)
    End Sub
End Class

''' <summary>
''' What the eight settings panels share: Language relabels every caption of the panel.
''' </summary>
Public Class SettingsPanel
    Inherits UserControl

    Private lng As Localizations.languages

    Public Property Language As Localizations.languages
        Get
            Return lng
        End Get
        Set(value As Localizations.languages)
            lng = value
            Relabel(Me, value)
        End Set
    End Property
End Class

''' <summary>
''' The parts the panels are laid out with. A control whose Tag is a key of the string tables is
''' relabelled with that key's text when the panel's language changes.
''' </summary>
Friend Module PanelLayout
    ''' <summary>
    ''' Only the first 60 bytes of a block reach the unit, so an SMS text holds at most 60.
    ''' </summary>
    Public Const SmsLength As Integer = 60

    Public Function Caption(Optional key As String = Nothing, Optional text As String = Nothing) As Label
        Return New Label With {.Tag = key, .Text = text, .AutoSize = True, .Anchor = AnchorStyles.Left}
    End Function

    Public Function Flag(Optional key As String = Nothing) As CheckBox
        Return New CheckBox With {.Tag = key, .AutoSize = True, .Anchor = AnchorStyles.Left}
    End Function

    Public Function Number(minimum As Integer, maximum As Integer) As NumericUpDown
        Return New NumericUpDown With {.Minimum = minimum, .Maximum = maximum, .Width = 70}
    End Function

    ''' <summary>
    ''' Brings what was typed into a number field into its range, as leaving the field does.
    ''' </summary>
    Public Sub Correct(n As NumericUpDown)
        Dim typed As Decimal
        If Decimal.TryParse(n.Text, typed) Then n.Value = Math.Min(n.Maximum, Math.Max(n.Minimum, Math.Round(typed)))
        n.Text = n.Value.ToString()
    End Sub

    Public Function TextField(maxLength As Integer, Optional width As Integer = 150) As TextBox
        Return New TextBox With {.MaxLength = maxLength, .Width = width}
    End Function

    Public Function SmsField(Optional width As Integer = 400) As TextBox
        Return TextField(SmsLength, width)
    End Function

    ''' <summary>
    ''' A table that grows a row at a time and takes the size of its cells.
    ''' </summary>
    Public Function Table(columns As Integer) As TableLayoutPanel
        Return New TableLayoutPanel With {.ColumnCount = columns, .AutoSize = True, .Padding = New Padding(6)}
    End Function

    ''' <summary>
    ''' Adds a row of cells, one per column; Nothing leaves a cell empty. Returns the row's cells.
    ''' </summary>
    Public Function AddRow(table As TableLayoutPanel, ParamArray cells As Control()) As Control()
        table.RowCount += 1
        For i As Integer = 0 To cells.Length - 1
            If cells(i) IsNot Nothing Then table.Controls.Add(cells(i), i, table.RowCount - 1)
        Next
        Return cells
    End Function

    ''' <summary>
    ''' Shows or hides every cell of a row.
    ''' </summary>
    Public Sub ShowRow(cells As Control(), visible As Boolean)
        For Each c As Control In cells
            If c IsNot Nothing Then c.Visible = visible
        Next
    End Sub

    Public Sub Relabel(parent As Control, language As Localizations.languages)
        Relabel(parent, Localizations.GetLanguage(language))
    End Sub

    Private Sub Relabel(parent As Control, rsx As Resources.ResourceManager)
        For Each c As Control In parent.Controls
            If TypeOf c.Tag Is String Then c.Text = rsx.GetString(c.Tag)
            If TypeOf c Is DataGridView Then
                For Each column As DataGridViewColumn In DirectCast(c, DataGridView).Columns
                    column.HeaderText = rsx.GetString(column.Name)
                Next
                c.Invalidate()
            End If
            Relabel(c, rsx)
        Next
    End Sub
End Module
