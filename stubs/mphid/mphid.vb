' Stand-in for the Microchip HID bootloader flasher that the program writes out as mphid.exe:
' "mphid -p <pid> -w <file.hex> [-s] [-r]" checks that the file is Intel HEX and sends it to the
' plugged bootloader of that product id, which the unit stand-in announces (see README.md).
' Exit code 0 only when the bootloader took the whole file.
Imports System.Net.Sockets

Module mphid

    Function Main(args As String()) As Integer
        Dim pid As String = Nothing, file As String = Nothing
        For i As Integer = 0 To args.Length - 2
            If args(i) = "-p" Then pid = args(i + 1)
            If args(i) = "-w" Then file = args(i + 1)
        Next
        If pid Is Nothing OrElse file Is Nothing Then
            Console.Error.WriteLine("usage: mphid -p <pid> -w <file.hex> [-s] [-r]")
            Return 1
        End If
        Try
            ' File names are matched without regard to case, as on the program's own system.
            Dim path As String = IO.Directory.GetFiles(".").FirstOrDefault(Function(f) String.Equals(IO.Path.GetFileName(f), file, StringComparison.OrdinalIgnoreCase))
            If path Is Nothing Then Throw New IO.FileNotFoundException("No file " & file)
            Dim hex As Byte() = IO.File.ReadAllBytes(path)
            If Devices.ParseHex(Text.Encoding.ASCII.GetString(hex)) Is Nothing Then Throw New FormatException(file & " is not an Intel HEX file")
            Dim device = Devices.Find("Win32_PnPEntity.PNPDeviceID", "PID_" & pid.ToUpperInvariant())
            If device Is Nothing Then Throw New InvalidOperationException("No bootloader with product id " & pid)
            Using client As New TcpClient("127.0.0.1", CInt(device("TcpPort")))
                client.GetStream().Write(hex, 0, hex.Length)
                client.Client.Shutdown(SocketShutdown.Send)
                If client.GetStream().ReadByte() <> 1 Then Throw New IO.IOException("The bootloader refused " & file)
            End Using
            Console.WriteLine("Wrote " & file)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 2
        End Try
    End Function
End Module
