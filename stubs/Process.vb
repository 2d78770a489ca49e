' Stand-in for Process.Start of a document, which Mono cannot do: it tries to run the file itself
' and fails with "Access denied". A document (anything but an .exe) is opened with the desktop's
' own handler, xdg-open, at its real path; a program starts as before. Compiled into the
' program's root namespace on this build only, so the program's Process.Start calls reach it.
Friend Class Process
    Inherits System.Diagnostics.Process

    Public Shared Shadows Function Start(fileName As String, Optional arguments As String = "") As Process
        Dim started As New Process With {.StartInfo = New ProcessStartInfo(fileName, arguments)}
        If Not fileName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            started.StartInfo = New ProcessStartInfo("xdg-open", """" & fileName.Replace("\", "/") & """") With {.UseShellExecute = False}
        End If
        CType(started, System.Diagnostics.Process).Start()
        Return started
    End Function
End Class
