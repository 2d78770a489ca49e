''' <summary>
''' Raise calls each handler of a delegate and ignores a null delegate. When a handler's target is
''' an ISynchronizeInvoke that requires invoking, it posts the call with BeginInvoke; otherwise it
''' calls the handler directly. set_numeric_safevalue clamps a value into a NumericUpDown's range,
''' so 150 with range 0 to 100 sets 100.
''' </summary>
Module Utility
    Public Sub Raise(ByVal [event] As [Delegate], ParamArray data As Object())
        If [event] Is Nothing Then
            Return
        End If

        For Each handler As [Delegate] In [event].GetInvocationList()

            Dim syncer As System.ComponentModel.ISynchronizeInvoke = TryCast(handler.Target, System.ComponentModel.ISynchronizeInvoke)

            If syncer IsNot Nothing AndAlso syncer.InvokeRequired Then
                syncer.BeginInvoke(handler, data)
            Else
                handler.DynamicInvoke(data)
            End If

        Next handler

    End Sub


    Public Sub set_numeric_safevalue(ByVal numupdown As NumericUpDown, ByVal val As Integer)

        If val >= numupdown.Minimum AndAlso val <= numupdown.Maximum Then


            numupdown.Value = val

        Else

            If val > numupdown.Maximum Then

                numupdown.Value = numupdown.Maximum

            Else


                numupdown.Value = numupdown.Minimum

            End If


        End If

    End Sub

End Module
