' Stand-in for one member of the VB run-time library that fails under Mono: Network.DownloadFile
' with showUI True throws NullReferenceException while building its progress dialog. My.Computer's
' Network here downloads the same way with no dialog; every other member is the library's own.
' Compiled into the program on this build only (see README.md).
Namespace My

    Partial Friend Class MyComputer
        Private ReadOnly networkWithoutDialog As New NetworkWithoutDialog

        Public Shadows ReadOnly Property Network As NetworkWithoutDialog
            Get
                Return networkWithoutDialog
            End Get
        End Property
    End Class

    Friend Class NetworkWithoutDialog
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(address As Uri, destinationFileName As String, userName As String, password As String, showUI As Boolean, connectionTimeout As Integer, overwrite As Boolean)
            MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite)
        End Sub
    End Class
End Namespace
