' Part of the stand-ins (see README.md). While the unit stand-in is plugged in, it announces each
' device it shows (the USB serial unit, or its HID bootloader) as one file of Name=Value lines in
' a folder under the temp folder. The WMI, serial-port and flasher stand-ins read them here.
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
End Module
