''' <summary>
''' Conversions between the unit's byte fields and .NET values. Words travel high byte first.
''' </summary>
Public Module ByteConversion

    ''' <summary>
    ''' The value as ASCII in a field of length bytes: a longer value is cut, the rest is zeros.
    ''' </summary>
    Public Function AsciiToBytes(ByVal value As String, ByVal length As Integer) As Byte()
        Dim field(length - 1) As Byte
        Dim data As Byte() = Text.Encoding.ASCII.GetBytes(If(value, ""))
        Array.Copy(data, field, Math.Min(data.Length, length))
        Return field
    End Function

    ''' <summary>
    ''' The ASCII text of a field, up to its first zero byte.
    ''' </summary>
    Public Function BytesToAscii(ByVal field As Byte()) As String
        Dim length As Integer = Array.IndexOf(field, CByte(0))
        If length < 0 Then length = field.Length
        Return Text.Encoding.ASCII.GetString(field, 0, length)
    End Function

    Public Function BytesToSignedWord(ByVal high As Byte, ByVal low As Byte) As Short
        Return CShort((CInt(high) << 8 Or low) - If(high >= &H80, &H10000, 0))
    End Function

    Public Function HighByte(ByVal word As UShort) As Byte
        Return CByte(word >> 8)
    End Function

    Public Function LowByte(ByVal word As UShort) As Byte
        Return CByte(word And &HFF)
    End Function
End Module
