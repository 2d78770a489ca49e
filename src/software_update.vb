Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

''' <summary>
''' Checks an online XML manifest for a newer release of the running application and can download
''' and start its installer. CheckForUpdates runs on a background task and gets the manifest through
''' GetOnlineUpdateInfo. It compares the manifest's version with the assembly version and shows
''' prompts in the language chosen by GetLanguage. Download is a separate task meant to follow a
''' True result from CheckForUpdates.
''' </summary>
Public Module software_update


    ''' <summary>
    ''' XmlSerializer maps the manifest's elements to these public fields, and Version must hold
    ''' text that System.Version can parse.
    ''' </summary>
    <Serializable>
    Public Class UpdateInfo
        Public Name As String
        Public Version As String
        Public Timestamp As DateTime
        Public ReleaseNote As String
    End Class


    ''' <summary>
    ''' The three message tables keep the same order (English, Italian, German, French, Spanish), so
    ''' one index from GetLanguage picks matching text in all of them.
    ''' </summary>
    Private str1() As String = {String.Format("A New version has been found.{0}Do you want To upgrade?", vbCrLf), String.Format("È stata trovata una nuova versione.{0}Desideri effettuare l'aggiornamento?", vbCrLf), String.Format("Es wurde eine neue Version gefunden. {0}Möchten Sie ein Upgrade durchführen?", vbCrLf), String.Format("Une nouvelle version a été trouvée.{0}Voulez-vous la mettre à jour ?", vbCrLf), String.Format("Se ha encontrado una nueva versión.{0}¿Quiere actualizarla?", vbCrLf)}
    Private str2() As String = {"Software update", "Aggiornamento software", "Software-Aktualisierung", "Mise à jour du logiciel", "Actualización del software"}
    Private str3() As String = {"The software is updated.", "Il software è aggiornato.", "Die Software ist auf dem neuesten Stand.", "Le logiciel est à jour.", "El software está actualizado."}

    ''' <summary>
    ''' Returns True only when the manifest was read and deserialized to a non-null object, which it
    ''' hands back through the ByRef info; no network or a failed ping returns False with no
    ''' message.
    ''' </summary>
    Private Function GetOnlineUpdateInfo(ByRef info As UpdateInfo, silent As Boolean) As Boolean


        If My.Computer.Network.IsAvailable = False Then Return False

        If My.Computer.Network.Ping("vendor.example") = False Then Return False

        Try
            Using reader = XmlReader.Create("http://update.vendor.example/software/smsbxx2-v3/update.xml")
                Dim xs = New XmlSerializer(GetType(UpdateInfo))
                info = CType(xs.Deserialize(reader), UpdateInfo)
            End Using

            If info IsNot Nothing Then Return True
        Catch ex As Exception
            ' Errors are shown only for non-silent checks.
            If silent = False Then MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function



    Private Function GetLanguage() As Integer
        ' For example, culture de-CH gives de and index 2, the German strings; any unlisted
        ' language falls back to 0, English.
        Select Case Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            Case "it"
                Return 1
            Case "de"
                Return 2
            Case "fr"
                Return 3
            Case "es"
                Return 4
            Case Else
                Return 0
        End Select
    End Function

    Public Function CheckForUpdates(silent As Boolean) As Task(Of Boolean)

        Return Task.Factory.StartNew(Function()
                                         Dim update As software_update.UpdateInfo = Nothing

                                         If GetOnlineUpdateInfo(update, silent) Then

                                             Dim onlineVersion As New Version(update.Version)

                                             Select Case My.Application.Info.Version.CompareTo(onlineVersion)
                                                 ' The installed build is newer, so nothing is shown
                                                 ' and the task returns False.
                                                 Case 1
                                                 Case -1
                                                     If MsgBox(str1(GetLanguage()), MsgBoxStyle.YesNo + MsgBoxStyle.Information, str2(GetLanguage())) = MsgBoxResult.Yes Then
                                                         Return True
                                                     End If
                                                 ' With equal versions the up-to-date notice appears
                                                 ' only for non-silent checks, and the result is
                                                 ' False.
                                                 Case 0
                                                     If silent = False Then
                                                         MsgBox(str3(GetLanguage()), MsgBoxStyle.Information, str2(GetLanguage()))
                                                     End If
                                             End Select

                                         End If

                                         Return False
                                     End Function)

    End Function

    Public Function Download() As Task(Of Boolean)
        Return Task.Factory.StartNew(Function()
                                         Dim installerPath As String = My.Computer.FileSystem.SpecialDirectories.Temp + "/SMSBxx2-V3_Series_installer.exe"

                                         Dim installerUri As New Uri("http://update.vendor.example/software/smsbxx2-v3/SMSBxx2-V3_Series_installer.exe")

                                         Try
                                             ' Shows the progress dialog, waits up to 300000 ms
                                             ' (five minutes), and overwrites any installer left
                                             ' in the temp folder.
                                             My.Computer.Network.DownloadFile(installerUri, installerPath, "", "", True, 300000, True)
                                             ' The installer starts only after the download
                                             ' completes; any failure goes to the catch, which
                                             ' always shows the error and returns False.
                                             Process.Start(installerPath)
                                             Return True

                                         Catch ex As Exception
                                             MsgBox(ex.Message, MsgBoxStyle.Critical)
                                         End Try

                                         Return False
                                     End Function)
    End Function
End Module
