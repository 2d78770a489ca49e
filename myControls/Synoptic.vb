''' <summary>
''' The live view of the unit: its clock, a lamp per digital input and relay, the SIM, alert, SMS
''' and wait symbols, network service and signal, the two analog readings, credit, operator and
''' firmware version. The SMSB242 (model 0) shows 4 inputs and 2 relays, the SMSB482 8 and 4.
''' </summary>
Public Class Synoptic
    Inherits UserControl

    Private ReadOnly LampOn As Color = Color.FromArgb(242, 146, 33)
    Private ReadOnly LampOff As Color = Color.Gainsboro
    Private ReadOnly Table As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(12)}
    Private ReadOnly Inputs(7) As Label
    Private ReadOnly Relays(3) As Label
    Private ReadOnly Captions(8) As Label
    Private ReadOnly lblVersion As Label = Reading(), lblDateTime As Label = Reading(), lblService As Label = Reading(),
        lblSignal As Label = Reading(), lblAnalog1 As Label = Reading(), lblAnalog2 As Label = Reading(),
        lblCredit As Label = Reading(), lblOperator As Label = Reading()
    Private ReadOnly Symbols As Label() = {Symbol("SIM"), Symbol("ALERT"), Symbol("SMS"), Symbol("WAIT")}
    Private Signal As New ProgressBar With {.Maximum = 31, .Width = 120, .Height = 14, .Margin = New Padding(3, 10, 3, 3)}

    Public Sub New()
        BackColor = Color.White
        For i As Integer = 0 To Captions.Length - 1
            Captions(i) = New Label With {.AutoSize = True, .Font = New Font(Font, FontStyle.Bold), .Margin = New Padding(3, 10, 12, 3)}
        Next
        AddRow(Captions(0), lblVersion)
        AddRow(Captions(1), lblDateTime)
        For i As Integer = 0 To 7
            Inputs(i) = Lamp("IN" & (i + 1))
        Next
        For i As Integer = 0 To 3
            Relays(i) = Lamp("REL" & (i + 1))
        Next
        AddRow(Captions(2), Inputs)
        AddRow(Captions(3), Relays)
        AddRow(Captions(4), Symbols(0), Symbols(1), Symbols(2), Symbols(3))
        AddRow(Captions(5), lblService, Signal, lblSignal)
        AddRow(Captions(6), lblAnalog1, lblAnalog2)
        AddRow(Captions(7), lblCredit)
        AddRow(Captions(8), lblOperator)
        Controls.Add(Table)
        SetCaptions()
        Clear()
        HideAll()
    End Sub

    Private Sub AddRow(caption As Label, ParamArray cells As Control())
        Dim row As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0)}
        row.Controls.AddRange(cells)
        Table.Controls.Add(caption)
        Table.Controls.Add(row)
    End Sub

    Private Shared Function Reading() As Label
        Return New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 11.25!), .ForeColor = Color.DimGray, .Margin = New Padding(3, 6, 12, 3)}
    End Function

    Private Function Lamp(text As String) As Label
        Return New Label With {.Text = text, .Size = New Size(48, 24), .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle, .BackColor = LampOff}
    End Function

    Private Function Symbol(text As String) As Label
        Dim s As Label = Lamp(text)
        s.BackColor = LampOn
        Return s
    End Function

    ''' <summary>
    ''' The captions come from the string table of the user interface language, English for any
    ''' language other than Italian, German or French.
    ''' </summary>
    Private Sub SetCaptions()
        Dim language As Localizations.languages = Localizations.languages.en
        [Enum].TryParse(Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, language)
        Dim rsx = Localizations.GetLanguage(language)
        Dim keys As String() = {"syn04", "syn01", "tpstr4", "tpstr6", "syn05", "syn06", "tpstr5", "syn07", "syn08"}
        For i As Integer = 0 To Captions.Length - 1
            Captions(i).Text = rsx.GetString(keys(i))
        Next
    End Sub

    ''' <summary>
    ''' 0 is the SMSB242 (4 inputs, 2 relays); any other model shows all 8 inputs and 4 relays.
    ''' </summary>
    Public WriteOnly Property Set_Model As Integer
        Set(value As Integer)
            For i As Integer = 4 To 7
                Inputs(i).Visible = value <> 0
            Next
            Relays(2).Visible = value <> 0
            Relays(3).Visible = value <> 0
        End Set
    End Property

    ''' <summary>
    ''' The firmware revision as the program keeps it (202 is version 2.02); 0 shows nothing.
    ''' </summary>
    Public WriteOnly Property SetVersion As Integer
        Set(value As Integer)
            lblVersion.Text = If(value = 0, "", String.Format("{0}.{1:00}", value \ 100, value Mod 100))
        End Set
    End Property

    Public WriteOnly Property Set_DateTime As DateTime
        Set(value As DateTime)
            lblDateTime.Text = value.ToString("dd/MM/yyyy HH:mm:ss")
        End Set
    End Property

    ''' <summary>
    ''' Bit n lights input n + 1.
    ''' </summary>
    Public WriteOnly Property Set_Inputs_Status As Byte
        Set(value As Byte)
            For i As Integer = 0 To 7
                Inputs(i).BackColor = If((value >> i And 1) = 1, LampOn, LampOff)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Bit n lights relay n + 1.
    ''' </summary>
    Public WriteOnly Property Set_Relays_Status As Byte
        Set(value As Byte)
            For i As Integer = 0 To 3
                Relays(i).BackColor = If((value >> i And 1) = 1, LampOn, LampOff)
            Next
        End Set
    End Property

    Public WriteOnly Property Set_Simbol_Sim_Visible As Boolean
        Set(value As Boolean)
            Symbols(0).Visible = value
        End Set
    End Property

    Public WriteOnly Property Set_Simbol_Alert_Visible As Boolean
        Set(value As Boolean)
            Symbols(1).Visible = value
        End Set
    End Property

    Public WriteOnly Property Set_Simbol_Sms_Visible As Boolean
        Set(value As Boolean)
            Symbols(2).Visible = value
        End Set
    End Property

    Public WriteOnly Property Set_Simbol_Wait_Visible As Boolean
        Set(value As Boolean)
            Symbols(3).Visible = value
        End Set
    End Property

    ''' <summary>
    ''' The network service state as the unit reports it: 0 is no service.
    ''' </summary>
    Public WriteOnly Property Set_Service As Byte
        Set(value As Byte)
            lblService.Text = If(value = 0, "-", "GSM")
        End Set
    End Property

    ''' <summary>
    ''' The signal level, 0 to 31; anything above 31 means not known.
    ''' </summary>
    Public WriteOnly Property Set_Signal As Byte
        Set(value As Byte)
            Signal.Value = If(value > 31, 0, value)
            lblSignal.Text = If(value > 31, "?", value.ToString)
        End Set
    End Property

    Public Sub Set_Analog_Input1_Value(value As Short, precision As Byte, symbol As String)
        lblAnalog1.Text = "AN1: " & Measure(value, precision, symbol)
    End Sub

    Public Sub Set_Analog_Input2_Value(value As Short, precision As Byte, symbol As String)
        lblAnalog2.Text = "AN2: " & Measure(value, precision, symbol)
    End Sub

    ''' <summary>
    ''' The reading with precision decimals, for example 1234 with precision 2 is "12.34".
    ''' </summary>
    Private Shared Function Measure(value As Short, precision As Byte, symbol As String) As String
        Return (value / 10 ^ precision).ToString("F" & precision, Globalization.CultureInfo.InvariantCulture) & " " & symbol
    End Function

    ''' <summary>
    ''' The credit text is shown only while credit is available.
    ''' </summary>
    Public Sub Set_Credit(available As Boolean, text As String)
        lblCredit.Text = text
        lblCredit.Visible = available
        Captions(7).Visible = available
    End Sub

    Public WriteOnly Property cops As String
        Set(value As String)
            lblOperator.Text = value
        End Set
    End Property

    Public ReadOnly Property IsVisible As Boolean
        Get
            Return Visible
        End Get
    End Property

    ''' <summary>
    ''' Empties the readings and turns every lamp off.
    ''' </summary>
    Public Sub Clear()
        For Each reading As Label In {lblDateTime, lblService, lblSignal, lblAnalog1, lblAnalog2, lblCredit, lblOperator}
            reading.Text = ""
        Next
        Signal.Value = 0
        Set_Inputs_Status = 0
        Set_Relays_Status = 0
    End Sub

    ''' <summary>
    ''' Hides the SIM, alert, SMS and wait symbols.
    ''' </summary>
    Public Sub HideAll()
        For Each s As Label In Symbols
            s.Visible = False
        Next
    End Sub
End Class
