' TEMPORARY compile shells, replaced by the real panels
Public Class PanelSimOptions
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Function GET_SIM_OPTIONS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SIM_OPTION(b As Byte())
    End Sub
    Public Property GetSender As String
End Class

Public Class PanelUsers
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Function GET_PASSWORD() As String
        Return ""
    End Function
    Public Sub SET_PASSWORD(b As String)
    End Sub
    Public Function GET_USER1() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER2() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER3() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER4() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER5() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER6() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER7() As Byte()
        Return New Byte(63) {}
    End Function
    Public Function GET_USER8() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_USER1(b As Byte())
    End Sub
    Public Sub SET_USER2(b As Byte())
    End Sub
    Public Sub SET_USER3(b As Byte())
    End Sub
    Public Sub SET_USER4(b As Byte())
    End Sub
    Public Sub SET_USER5(b As Byte())
    End Sub
    Public Sub SET_USER6(b As Byte())
    End Sub
    Public Sub SET_USER7(b As Byte())
    End Sub
    Public Sub SET_USER8(b As Byte())
    End Sub
End Class

Public Class PanelDigitalInputs
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Property Model As Integer
    Public Function GET_SETTINGS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SETTINGS(b As Byte())
    End Sub
    Public Function GET_SETTINGS2() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SETTINGS2(b As Byte())
    End Sub
    Public Property SMS_CLOSED(i As Integer) As Byte()
        Get
            Return New Byte(63) {}
        End Get
        Set(v As Byte())
        End Set
    End Property
    Public Property SMS_OPEN(i As Integer) As Byte()
        Get
            Return New Byte(63) {}
        End Get
        Set(v As Byte())
        End Set
    End Property
    Public Sub ValidateData()
    End Sub
End Class

Public Class PanelAnalogInputs
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Property Model As Integer
    Public Function GET_SETTINGS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SETTINGS(b As Byte())
    End Sub
    Public Sub ValidateData()
    End Sub
    Public Function GET_INPUT1_SMS_HIGH() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_INPUT1_SMS_HIGH(b As Byte())
    End Sub
    Public Function GET_INPUT1_SMS_LOW() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_INPUT1_SMS_LOW(b As Byte())
    End Sub
    Public Function GET_INPUT2_SMS_HIGH() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_INPUT2_SMS_HIGH(b As Byte())
    End Sub
    Public Function GET_INPUT2_SMS_LOW() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_INPUT2_SMS_LOW(b As Byte())
    End Sub
End Class

Public Class PanelOutputs
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Property Model As Integer
    Public Function GET_OUTPUT1_OPEN() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT1_OPEN(b As Byte())
    End Sub
    Public Function GET_OUTPUT1_CLOSE() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT1_CLOSE(b As Byte())
    End Sub
    Public Function GET_OUTPUT2_OPEN() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT2_OPEN(b As Byte())
    End Sub
    Public Function GET_OUTPUT2_CLOSE() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT2_CLOSE(b As Byte())
    End Sub
    Public Function GET_OUTPUT3_OPEN() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT3_OPEN(b As Byte())
    End Sub
    Public Function GET_OUTPUT3_CLOSE() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT3_CLOSE(b As Byte())
    End Sub
    Public Function GET_OUTPUT4_OPEN() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT4_OPEN(b As Byte())
    End Sub
    Public Function GET_OUTPUT4_CLOSE() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUT4_CLOSE(b As Byte())
    End Sub
    Public Function GET_OUTPUTS_CMD_OFF() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUTS_CMD_OFF(b As Byte())
    End Sub
    Public Function GET_OUTPUTS_CMD_ON() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_OUTPUTS_CMD_ON(b As Byte())
    End Sub
End Class

Public Class PanelPowerfail
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Function GET_SETTINGS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SETTINGS(b As Byte())
    End Sub
    Public Function GET_POWER_FAIL_SMS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_POWER_FAIL_SMS(b As Byte())
    End Sub
    Public Function GET_POWER_UP_SMS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_POWER_UP_SMS(b As Byte())
    End Sub
End Class

Public Class PanelPeriodic
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Function GET_SETTINGS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SETTINGS(b As Byte())
    End Sub
End Class

Public Class PanelRing
    Inherits UserControl
    Public Property Language As Localizations.languages
    Public Property Model As Integer
    Public Function GET_SETTINGS() As Byte()
        Return New Byte(63) {}
    End Function
    Public Sub SET_SETTINGS(b As Byte())
    End Sub
    Public Sub CLEAR_USERS()
    End Sub
    Public Sub SET_USER(b As Byte())
    End Sub
    Public Sub POPOLATE_USERS()
    End Sub
    Public Function GET_USERS() As List(Of Byte())
        Return New List(Of Byte())
    End Function
End Class

