Public Class SynopticTests

    ''' <summary>
    ''' A 36-byte status reply as the unit sends it: clock, inputs 1 and 3, relays 1 and 2, SIM,
    ''' service, signal 20, SMS, AN1 1234 with precision 2 in °C, AN2 -5 in V, the given credit.
    ''' </summary>
    Private Shared Function StatusReply(creditHigh As Byte, creditLow As Byte) As Byte()
        Return {24, 12, 15, 0, 10, 30, 45, &B101, &B11, 1, 1, 20, 0, 1, 4, 210, 255, 251, 2, 0,
                176, 67, 0, 0, 0, 0, 86, 0, 0, 0, 0, 0, creditHigh, creditLow, 0, 0}
    End Function

    ''' <summary>
    ''' Feeds a decoded reply to Form1's own StatusChanged handler and returns the synoptic's texts.
    ''' </summary>
    Private Shared Function ShowStatus(form As Form1, reply As Byte()) As List(Of String)
        Dim butler As Global.SMSBxx2.SMSBxx2 = Member(form, "Butler")
        Dim status As New Global.SMSBxx2.SMSBxx2.SystemStatusClass
        Assert.True(status.LoadData(reply))
        butler.GetType().GetField("_SystemStatus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(butler, status)
        Invoke(form, "Butler_StatusChanged", butler, EventArgs.Empty)
        Return Texts(form.Synoptic1)
    End Function

    ''' <summary>
    ''' Block 57: byte 0 above zero shows the credit.
    ''' </summary>
    Private Shared Function SimOptions(credit As Byte) As Byte()
        Dim block(63) As Byte
        block(0) = credit
        Return block
    End Function

    Private Shared Function Texts(parent As Control) As List(Of String)
        Dim list As New List(Of String)
        For Each c As Control In parent.Controls
            If TypeOf c Is Label AndAlso c.Visible Then list.Add(c.Text)
            list.AddRange(Texts(c))
        Next
        Return list
    End Function

    <Fact>
    Public Sub StatusReply_ReachesSynopticReadings()
        Dim form As Form1 = StartMainForm()
        Try
            form.PanelSimOptions1.SET_SIM_OPTION(SimOptions(1))
            Dim shown = ShowStatus(form, StatusReply(4, 210))
            Assert.Contains("AN1: 12.34 °C", shown)
            Assert.Contains("AN2: -5 V", shown)
            Assert.Contains("12.34", shown)
            Assert.Contains("SIM", shown)
            Assert.DoesNotContain("ALERT", shown)
        Finally
            CloseMainForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub NoCredit_CyclesPlaceholders_AndCreditHiddenWhenNotShown()
        Dim form As Form1 = StartMainForm()
        Try
            form.PanelSimOptions1.SET_SIM_OPTION(SimOptions(1))
            ' -100 hundredths means no credit value.
            For Each expected In {"???", "-??", "?-?", "??-", "???"}
                Assert.Contains(expected, ShowStatus(form, StatusReply(&HFF, &H9C)))
            Next
            form.PanelSimOptions1.SET_SIM_OPTION(SimOptions(0))
            Assert.DoesNotContain("12.34", ShowStatus(form, StatusReply(4, 210)))
        Finally
            CloseMainForm(form)
        End Try
    End Sub
End Class
