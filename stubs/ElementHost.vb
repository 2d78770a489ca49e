' Stand-in for System.Windows.Forms.Integration.ElementHost (WindowsFormsIntegration), which Mono
' lacks: a plain Control that shows its Child filling it. Compiled into the program on this build
' only (see README.md).
Namespace Global.System.Windows.Forms.Integration

    Public Class ElementHost
        Inherits Control

        Private _child As Control

        Public Property Child As Control
            Get
                Return _child
            End Get
            Set(value As Control)
                If _child IsNot Nothing Then Controls.Remove(_child)
                _child = value
                If value IsNot Nothing Then
                    value.Dock = DockStyle.Fill
                    Controls.Add(value)
                End If
            End Set
        End Property
    End Class
End Namespace
