' Part of the stand-ins (see README.md). While the unit stand-in is plugged in, it announces each
' device it shows (the USB serial unit, or its HID bootloader) as one file of Name=Value lines in
' a folder under the temp folder. The WMI, serial-port and flasher stand-ins read them here; the
' flasher and the unit's bootloader read firmware parts with ParseHex.
Friend Module Devices
    Friend ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "smsb-devices")

    ''' <summary>
    ''' Every device plugged in right now; a file being rewritten is skipped.
    ''' </summary>
    Friend Function Plugged() As List(Of Dictionary(Of String, String))
        Dim list As New List(Of Dictionary(Of String, String))
        If Not IO.Directory.Exists(Folder) Then Return list
        For Each file As String In IO.Directory.GetFiles(Folder, "*.dev")
            Try
                Dim device As New Dictionary(Of String, String)
                For Each line As String In IO.File.ReadAllLines(file)
                    Dim eq As Integer = line.IndexOf("="c)
                    If eq > 0 Then device(line.Substring(0, eq)) = line.Substring(eq + 1)
                Next
                list.Add(device)
            Catch ex As IO.IOException
            End Try
        Next
        Return list
    End Function

    ''' <summary>
    ''' The first plugged device whose value under name contains text, or Nothing.
    ''' </summary>
    Friend Function Find(name As String, text As String) As Dictionary(Of String, String)
        Return Plugged().FirstOrDefault(Function(d) d.ContainsKey(name) AndAlso d(name).Contains(text))
    End Function

    ''' <summary>
    ''' The records of an Intel HEX file (":" and hex pairs whose count and checksum agree, the
    ''' last one the end-of-file record), or Nothing.
    ''' </summary>
    Friend Function ParseHex(content As String) As List(Of Byte())
        Dim parsed As New List(Of Byte())
        For Each record As String In content.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If Not record.StartsWith(":") OrElse record.Length Mod 2 = 0 OrElse record.Length < 11 Then Return Nothing
            Dim data(record.Length \ 2 - 1) As Byte
            For i As Integer = 0 To data.Length - 1
                If Not Byte.TryParse(record.Substring(1 + i * 2, 2), Globalization.NumberStyles.HexNumber, Nothing, data(i)) Then Return Nothing
            Next
            If data(0) <> data.Length - 5 OrElse data.Sum(Function(b) CInt(b)) Mod 256 <> 0 Then Return Nothing
            parsed.Add(data)
        Next
        Return If(parsed.Count > 0 AndAlso parsed.Last()(3) = 1, parsed, Nothing)
    End Function
End Module
