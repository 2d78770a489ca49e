''' <summary>
''' Starts the main form as the program does and checks that its title uses the first two parts of
''' ProductVersion and that the status label reaches the localized systr8 text within the pump's
''' wait. It also checks the front panel and the localized File menu, then always closes the form.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_OpensMainWindowDisconnected()
        Dim form As Form1 = StartMainForm()
        Try
            Assert.Equal(String.Format("SMSBxx2-V3 Series v{0}.{1}", form.ProductVersion.Split("."c)(0), form.ProductVersion.Split("."c)(1)), form.Text)
            Assert.True(PumpUntil(Function() form.StatusLabel1.Text = myControls.Localizations.GetLanguage(form.SetLanguage).GetString("systr8")))
            Assert.True(form.PanelloFronte.Visible)
            Assert.Equal(myControls.Localizations.GetLanguage(form.SetLanguage).GetString("mnstr01"), form.FileToolStripMenuItem.Text)
        Finally
            CloseMainForm(form)
        End Try
    End Sub
End Class
