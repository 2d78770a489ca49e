''' <summary>
''' Turns the six characters of an analog channel's unit symbol, as the unit sends them in its
''' Latin-1 character set (for example "°C" or "µA"), into text; a zero ends the symbol early.
''' </summary>
Public Class MeasureUnitCharset
    Implements IDisposable

    Private charset As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

    Public Function ConvertCharsetValuesToString(ByVal c1 As Byte, ByVal c2 As Byte, ByVal c3 As Byte, ByVal c4 As Byte, ByVal c5 As Byte, ByVal c6 As Byte) As String
        Dim values As Byte() = {c1, c2, c3, c4, c5, c6}
        Dim length As Integer = Array.IndexOf(values, CByte(0))
        Return charset.GetString(values, 0, If(length < 0, values.Length, length)).Trim()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        charset = Nothing
    End Sub
End Class
