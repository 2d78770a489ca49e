' Stand-in for the program's installer that the update server hands out: it installs nothing and
' says what it would install, from the update.xml served beside it.
Module installer

    Sub Main()
        Dim info As New Xml.XmlDocument
        Dim release As String = "the latest release"
        Try
            info.Load("http://update.vendor.example/software/smsbxx2-v3/update.xml")
            release = info.SelectSingleNode("/UpdateInfo/Name").InnerText & " " & info.SelectSingleNode("/UpdateInfo/Version").InnerText
        Catch ex As Exception
        End Try
        Console.WriteLine("Installer stand-in: would install {0} over the program, then start it.", release)
    End Sub
End Module
