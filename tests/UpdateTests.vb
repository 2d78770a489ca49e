''' <summary>
''' The update checks against the update-server stand-in's files, served from a copy whose
''' versions a test sets, on 127.0.0.1:80 (vendor.example and update.vendor.example point there).
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "smsb-update-server")
    Private Server As Diagnostics.Process

    ''' <summary>
    ''' The program shows its main form before any check. Mono's Windows Forms runs every awaited
    ''' continuation on the thread that made its synchronization context first, so that is made
    ''' here on the test's thread, not by a check's message box on a pool thread.
    ''' </summary>
    Public Sub New()
        Dim first As New WindowsFormsSynchronizationContext
    End Sub

    Private Sub Serve(softwareVersion As String)
        My.Computer.FileSystem.CopyDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "update-server"), Root, True)
        Dim xml As String = IO.Path.Combine(Root, "software", "smsbxx2-v3", "update.xml")
        IO.File.WriteAllText(xml, IO.File.ReadAllText(xml).Replace("1.0.0.0", softwareVersion))
        Server = Diagnostics.Process.Start(New ProcessStartInfo("python3", "-m http.server 80 --bind 127.0.0.1 --directory " & Root) With {.UseShellExecute = False, .RedirectStandardError = True})
        Assert.True(PumpUntil(Function() My.Computer.Network.IsAvailable AndAlso Reachable(), 10), "update server did not start")
    End Sub

    Private Shared Function Reachable() As Boolean
        Try
            Using client As New Net.Sockets.TcpClient("127.0.0.1", 80)
                Return True
            End Using
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Server IsNot Nothing AndAlso Not Server.HasExited Then
            Server.Kill()
            Server.WaitForExit()
        End If
        If IO.Directory.Exists(Root) Then IO.Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Waits for the program's message box with the button, presses it and returns the box's
    ''' caption; Nothing if no such box came before ended. A box is pressed once shown: showing it
    ''' resets its result.
    ''' </summary>
    Private Shared Function Press(button As String, ended As Func(Of Boolean)) As String
        Dim box As Form = Nothing
        PumpUntil(Function()
                      box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.Controls.OfType(Of Button).Any(Function(b) b.Text = button))
                      Return box IsNot Nothing OrElse ended()
                  End Function, 30)
        If box Is Nothing Then Return Nothing
        Dim caption As String = box.Text
        box.Invoke(Sub() box.Controls.OfType(Of Button).First(Function(b) b.Text = button).PerformClick())
        Return caption
    End Function

    ''' <summary>
    ''' Presses the button of the check's message box, then waits for the check to end.
    ''' </summary>
    Private Shared Function Answer(task As Task, button As String) As String
        Dim caption As String = Press(button, Function() task.IsCompleted)
        If caption IsNot Nothing Then Assert.True(task.Wait(30000), "the check did not end")
        Return caption
    End Function

    <Fact>
    Public Sub SoftwareCheck_SameVersion_SaysUpToDate()
        Serve(My.Application.Info.Version.ToString)
        Dim check = software_update.CheckForUpdates(False)
        Dim caption As String = Answer(check, "OK")
        Assert.False(check.Result)
        Assert.Equal("Software update", caption)
    End Sub

    <Fact>
    Public Sub SoftwareCheck_HigherVersion_OffersAndDownloadsInstaller()
        Serve("99.0.0.0")
        Dim check = software_update.CheckForUpdates(True)
        Dim caption As String = Answer(check, "Yes")
        Assert.True(check.Result)
        Assert.Equal("Software update", caption)
        Dim installer As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "SMSBxx2-V3_Series_installer.exe")
        If IO.File.Exists(installer) Then IO.File.Delete(installer)
        Assert.True(software_update.Download().Result)
        Assert.True(IO.File.Exists(installer))
    End Sub

    ''' <summary>
    ''' The start-up check offers a newer version whose installer is not there: the form's first
    ''' link stops before the new one starts.
    ''' </summary>
    <Fact>
    Public Sub SoftwareCheck_DownloadFails_StopsTheFirstLinkBeforeTheNext()
        Serve("99.0.0.0")
        IO.File.Delete(IO.Path.Combine(Root, "software", "smsbxx2-v3", "SMSBxx2-V3_Series_installer.exe"))
        Dim form As Form1 = StartMainForm()
        Try
            Dim first As Global.SMSBxx2.SMSBxx2 = Member(form, "Butler")
            Assert.Equal("Software update", Press("Yes", Function() False))
            Assert.NotNull(Press("OK", Function() False))
            Assert.True(PumpUntil(Function() Member(form, "Butler") IsNot first, 30))
            Assert.False(CType(Member(first, "SearchThread"), Threading.Thread).IsAlive)
        Finally
            CloseMainForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub FirmwareCheck_OffersOnlyHigherVersion()
        Serve(My.Application.Info.Version.ToString)
        Dim unit As New Global.SMSBxx2.SMSBxx2 With {.Revision = 202}
        Dim check = firmware_update.CheckForUpdates(unit)
        Assert.Equal("Firmware update", Answer(check, "No"))
        Assert.False(check.Result)
        unit.Revision = 203
        check = firmware_update.CheckForUpdates(unit)
        Assert.Null(Answer(check, "No"))
        Assert.False(check.Result)
    End Sub
End Class
