#Region "Imports"

Imports System.IO
Imports System.Management
Imports System.Xml
Imports System.Xml.Serialization

#End Region

''' <summary>
''' Checks a connected unit's firmware revision and, if the user agrees, reflashes it in two stages
''' with an external flashing tool run as a child process. CheckForUpdates does the work on a task.
''' When the network is available, it deserializes an UpdateInfo from an XML feed and compares its
''' Version with the unit's Revision. Otherwise it compares the revision with 202 and uses hex
''' images bundled as resources. After consent it calls the unit's Bootloader method, and then Flash
''' or FlashOffline writes the tool and images to a temp folder, makes that folder current, polls
''' WMI through SearchHidPort until the device reports the expected stage name, and runs the tool on
''' P1, then P2. User messages come from parallel string arrays indexed by GetLanguage.
''' </summary>
Public Module firmware_update

#Region "Vars"
    ''' <summary>
    ''' Every message array holds five translations in the same order (English, Italian, German,
    ''' French, Spanish), so one index from GetLanguage picks the same language in all of them;
    ''' adding a language means appending to each array and adding a Case to GetLanguage.
    ''' </summary>
    Private str1() As String = {"A New version has been found." & vbCrLf & "Do you want To upgrade?",
                                "È stata trovata una nuova versione." & vbCrLf & "Desideri effettuare l'aggiornamento?",
                                "Es wurde eine neue Version gefunden. " & vbCrLf & "Möchten Sie ein Upgrade durchführen?",
                                "Une nouvelle version a été trouvée." & vbCrLf & "Voulez-vous la mettre à jour ?",
                                "Se ha encontrado una nueva versión." & vbCrLf & "¿Quiere actualizarla?"}

    Private str2() As String = {"Firmware update",
                                "Aggiornamento firmware",
                                "Firmware-Aktualisierung",
                                "Mise à jour du firmware",
                                "Actualización del firmware"}

    Private str3() As String = {"The software is updated.",
                                "Il software è aggiornato.",
                                "Die Software ist auf dem neuesten Stand.",
                                "Le logiciel est à jour.",
                                "El software está actualizado."}

    Private str4() As String = {"Firmware updated successfully!",
                                "Firmware aggiornato con successo!",
                                "Firmware erfolgreich aktualisiert!",
                                "Mise à jour du firmware réussie !",
                                "El firmware se actualizó con éxito!"}
#End Region

    Public Enum Models
        NONE = -1
        SMSB242 = 0
        SMSB482 = 1
    End Enum

    ''' <summary>
    ''' Shape of the update.xml feed read by XmlSerializer; public fields map to elements of the
    ''' same names. P1 and P2 are file names appended to the base URI in Flash. Version goes through
    ''' Val and CInt, so "203" compares as 203 while "2.03" compares as 2; its dots become
    ''' underscores in the temp folder name.
    ''' </summary>
    <Serializable()>
    Public Class UpdateInfo
        Public P1 As String
        Public P2 As String
        Public Version As String
        Public Timestamp As DateTime
        Public ReleaseNote As String
    End Class

#Region "WMI class"

    ''' <summary>
    ''' Property layout of the WMI Win32_PnPEntity class; SearchHidPort queries that class but reads
    ''' PNPDeviceID from each ManagementObject by name.
    ''' </summary>
    Private Class Win32_PnPEntity
        ''' <summary> 
        ''' Availability 
        ''' </summary> 
        Public Property Availability As UInt16

        ''' <summary> 
        ''' Caption 
        ''' </summary> 
        Public Property Caption As String

        ''' <summary> 
        ''' ClassGuid 
        ''' </summary> 
        Public Property ClassGuid As String

        ''' <summary> 
        ''' CompatibleID 
        ''' </summary> 
        Public Property CompatibleID As String()

        ''' <summary> 
        ''' ConfigManagerErrorCode 
        ''' </summary> 
        Public Property ConfigManagerErrorCode As UInt32

        ''' <summary> 
        ''' ConfigManagerUserConfig 
        ''' </summary> 
        Public Property ConfigManagerUserConfig As Boolean

        ''' <summary> 
        ''' CreationClassName 
        ''' </summary> 
        Public Property CreationClassName As String

        ''' <summary> 
        ''' Description 
        ''' </summary> 
        Public Property Description As String

        ''' <summary> 
        ''' DeviceID 
        ''' </summary> 
        Public Property DeviceID As String

        ''' <summary> 
        ''' ErrorCleared 
        ''' </summary> 
        Public Property ErrorCleared As Boolean

        ''' <summary> 
        ''' ErrorDescription 
        ''' </summary> 
        Public Property ErrorDescription As String

        ''' <summary> 
        ''' HardwareID 
        ''' </summary> 
        Public Property HardwareID As String()

        ''' <summary> 
        ''' InstallDate 
        ''' </summary> 
        Public Property InstallDate As DateTime

        ''' <summary> 
        ''' LastErrorCode 
        ''' </summary> 
        Public Property LastErrorCode As UInt32

        ''' <summary> 
        ''' Manufacturer 
        ''' </summary> 
        Public Property Manufacturer As String

        ''' <summary> 
        ''' Name 
        ''' </summary> 
        Public Property Name As String

        ''' <summary> 
        ''' PNPClass 
        ''' </summary> 
        Public Property PNPClass As String

        ''' <summary> 
        ''' PNPDeviceID 
        ''' </summary> 
        Public Property PNPDeviceID As String

        ''' <summary> 
        ''' PowerManagementCapabilities 
        ''' </summary> 
        Public Property PowerManagementCapabilities As UInt16()

        ''' <summary> 
        ''' PowerManagementSupported 
        ''' </summary> 
        Public Property PowerManagementSupported As Boolean

        ''' <summary> 
        ''' Present 
        ''' </summary> 
        Public Property Present As Boolean

        ''' <summary> 
        ''' Service 
        ''' </summary> 
        Public Property Service As String

        ''' <summary> 
        ''' Status 
        ''' </summary> 
        Public Property Status As String

        ''' <summary> 
        ''' StatusInfo 
        ''' </summary> 
        Public Property StatusInfo As UInt16

        ''' <summary> 
        ''' SystemCreationClassName 
        ''' </summary> 
        Public Property SystemCreationClassName As String

        ''' <summary> 
        ''' SystemName 
        ''' </summary> 
        Public Property SystemName As String

    End Class

    ''' <summary>
    ''' Layout of the objects returned by GetDeviceProperties; SearchHidPort reads their KeyName,
    ''' DeviceID and Data items by name.
    ''' </summary>
    Private Class Win32_PnPDeviceProperty

        ''' <summary> 
        ''' Key 
        ''' </summary> 
        Public Property Key As String

        ''' <summary> 
        ''' KeyName 
        ''' </summary> 
        Public Property KeyName As String

        ''' <summary> 
        ''' Type 
        ''' </summary> 
        Public Property Type As UInt32

        ''' <summary> 
        ''' DeviceID 
        ''' </summary> 
        Public Property DeviceID As String

    End Class

#End Region

#Region "Functions"

    ''' <summary>
    ''' Maps the current culture's two-letter language to the message-array index, e.g. "de-CH"
    ''' gives "de" and 2; any language not listed falls back to 0, English.
    ''' </summary>
    Private Function GetLanguage() As Integer
        Select Case System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName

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

    ''' <summary>
    ''' Scans HID-class PnP entities for one whose PNPDeviceID contains the given USB identifier,
    ''' and returns that device's bus-reported description through deviceName. It returns False when
    ''' no device matches, when the first matching device yields no property array, or on a
    ''' ManagementException. deviceName is written only on success, so a caller reusing the variable
    ''' keeps its earlier value after a failed poll.
    ''' </summary>
    Private Function SearchHidPort(Optional ByRef deviceName As String = "") As Boolean
        Try

            Dim searcher As New ManagementObjectSearcher("root\CIMV2",
                                                         "SELECT * FROM Win32_PnPEntity WHERE PNPClass = 'HIDClass'")

            For Each device As ManagementObject In searcher.Get

                If CStr(device.Item("PNPDeviceID")).Contains("USB\VID_04D8&PID_F07A") Then

                    ' GetDeviceProperties has an input slot for property keys, left Nothing here,
                    ' and an output slot that receives the property array, so the argument array
                    ' needs two elements.
                    Dim obj() As Object = {Nothing, Nothing}

                    device.InvokeMethod("GetDeviceProperties", obj)

                    Dim devData() As ManagementBaseObject = DirectCast(obj(1), ManagementBaseObject())

                    If devData Is Nothing Then Return False

                    For Each o As ManagementBaseObject In devData
                        ' Only the bus-reported description whose DeviceID also contains 04D8 is
                        ' accepted; its Data is the stage name, such as P1#B482, that the flash
                        ' routines test.
                        If CStr(o.Item("KeyName")).Contains("DEVPKEY_Device_BusReportedDeviceDesc") AndAlso
                            CStr(o.Item("DeviceID")).Contains("04D8") Then
                            deviceName = CStr(o.Item("Data"))
                            Return True
                        End If
                    Next

                End If

            Next

        Catch ex As ManagementException

        End Try

        Return False

    End Function

#Region "Firmware update online"

    ''' <summary>
    ''' Online flashing. It writes the tool and downloads both images into a folder named after the
    ''' version, e.g. Version "3.1" gives smsbxx2_3_1, and makes that folder current so the tool
    ''' finds the files by relative name. Each stage polls every 500 ms for up to 30 s. Any failure,
    ''' whether a download, a wrong stage name, a timeout or a nonzero exit code, shows one generic
    ''' error and returns False. On both paths the working directory is reset to the application
    ''' folder, not to whatever was current before.
    ''' </summary>
    Private Function Flash(Uinfo As UpdateInfo) As Boolean

        Dim CurrentPath As String = My.Application.Info.DirectoryPath
        Dim BaseUri As String = "http://update.vendor.example/firmware/smsbxx2-v3/"

        Try
            Dim TmpPath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\smsbxx2_" & Uinfo.Version.Replace(".", "_")
            Dim sw As New Stopwatch
            Dim deviceName As String = ""
            Dim flashed As Boolean = False

            My.Computer.FileSystem.CreateDirectory(TmpPath)
            My.Computer.FileSystem.WriteAllBytes(TmpPath & "\mphid.exe", My.Resources.mphidflash, False)

            ' No credentials and no progress UI; each download gets a 10000 ms connection timeout
            ' and overwrites a file left by an earlier attempt.
            My.Computer.Network.DownloadFile(New Uri(BaseUri & Uinfo.P1), TmpPath & "\P1.hex", Nothing, Nothing, False, 10000, True)
            My.Computer.Network.DownloadFile(New Uri(BaseUri & Uinfo.P2), TmpPath & "\P2.hex", Nothing, Nothing, False, 10000, True)

            ' This fixed pause falls between the caller's Bootloader request and the first device
            ' search.
            Threading.Thread.Sleep(5000)

            Directory.SetCurrentDirectory(TmpPath)

            sw.Start()
            Do
                Threading.Thread.Sleep(500)
                If SearchHidPort(deviceName) Then
                    ' Finding the device under any name other than the expected stage aborts at
                    ' once instead of waiting out the window.
                    If deviceName <> "P1#B482" Then Throw New Exception
                    Using pr = Process.Start("mphid.exe", "-p f07a -w P1.HEX -s -r")
                        pr.WaitForExit()
                        If pr.ExitCode <> 0 Then Throw New Exception
                        flashed = True
                        Exit Do
                    End Using
                End If
            Loop Until sw.ElapsedMilliseconds >= 30000

            If Not flashed Then
                Throw New Exception
            End If

            ' flashed is reset and the stopwatch restarted so the second stage gets its own 30 s
            ' window, and the device must now report P2#B482.
            flashed = False
            sw.Restart()
            Do
                Threading.Thread.Sleep(500)
                If SearchHidPort(deviceName) Then
                    If deviceName <> "P2#B482" Then Throw New Exception
                    Using pr = Process.Start("mphid.exe", "-p f07a -w P2.HEX -s -r")
                        pr.WaitForExit()
                        If pr.ExitCode <> 0 Then Throw New Exception
                        flashed = True
                        Exit Do
                    End Using
                End If
            Loop Until sw.ElapsedMilliseconds >= 30000

            If Not flashed Then
                Throw New Exception
            End If

            Directory.SetCurrentDirectory(CurrentPath)
            Return True

        Catch ex As Exception
            MsgBox("Updating error!", MsgBoxStyle.Exclamation, "Error!")
            Directory.SetCurrentDirectory(CurrentPath)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads update.xml straight from the server and deserializes it. Every exception (network,
    ''' malformed XML) is swallowed and reported as False, so callers cannot tell why it failed.
    ''' info is replaced only when deserialization succeeds.
    ''' </summary>
    Private Function GetOnlineUpdateInfo(ByRef info As UpdateInfo) As Boolean

        Dim xmlFile As XmlReader
        Dim xmlDoc As XmlSerializer

        Try
            xmlFile = XmlReader.Create("http://update.vendor.example/firmware/smsbxx2-v3/update.xml")
            Using xmlFile
                xmlDoc = New XmlSerializer(GetType(UpdateInfo))
                info = CType(xmlDoc.Deserialize(xmlFile), UpdateInfo)
            End Using
            If Not info Is Nothing Then Return True
        Catch ex As Exception
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Runs the revision check, the prompt and the flashing on a task started through
    ''' Task.Factory.StartNew, so the MsgBox dialogs are shown from that task's thread. The result
    ''' is True only when the user accepted and flashing succeeded; declining, no newer version, a
    ''' feed failure or a flash failure all give False.
    ''' </summary>
    Public Function CheckForUpdates(smsxx2 As SMSBxx2) As Task(Of Boolean)

        Return Task(Of Boolean).Factory.StartNew(Function()

                                                     Dim v As Integer = smsxx2.Revision

                                                     If My.Computer.Network.IsAvailable Then

                                                         Dim onlineUpdate As UpdateInfo = Nothing

                                                         If GetOnlineUpdateInfo(onlineUpdate) Then
                                                             ' Example: Revision 201 with Version "202" offers
                                                             ' the upgrade; Version "201" returns False without
                                                             ' asking.
                                                             If CInt(Val(onlineUpdate.Version)) > v Then
                                                                 If MsgBox(str1(GetLanguage), MsgBoxStyle.YesNo + MsgBoxStyle.Information,
                                                                           str2(GetLanguage)) = MsgBoxResult.Yes Then
                                                                     ' Bootloader is called before flashing because Flash
                                                                     ' then searches for the unit only under its
                                                                     ' bootloader stage names.
                                                                     smsxx2.Bootloader()
                                                                     If Flash(onlineUpdate) Then
                                                                         MsgBox(str4(GetLanguage), MsgBoxStyle.Information, str2(GetLanguage))
                                                                         Return True
                                                                     End If
                                                                 End If
                                                             End If
                                                         End If
                                                     Else
                                                         ' Without a network only the bundled 202 images are
                                                         ' available, so a unit at 201 is offered them and
                                                         ' one at 202 or later is not.
                                                         If v < 202 Then
                                                             If MsgBox(str1(GetLanguage), MsgBoxStyle.YesNo + MsgBoxStyle.Information,
                                                                       str2(GetLanguage)) = MsgBoxResult.Yes Then
                                                                 smsxx2.Bootloader()
                                                                 If FlashOffline() Then
                                                                     MsgBox(str4(GetLanguage), MsgBoxStyle.Information, str2(GetLanguage))
                                                                     Return True
                                                                 End If
                                                             End If
                                                         End If
                                                     End If

                                                     Return False

                                                 End Function)

    End Function

#End Region

    ''' <summary>
    ''' Same two-stage sequence as Flash, but the images are written from resources into a fixed
    ''' folder, there is no initial 5 s pause, each window is 10 s, and the failure dialog shows the
    ''' exception's message.
    ''' </summary>
    Public Function FlashOffline() As Boolean

        Dim CurrentPath As String = My.Application.Info.DirectoryPath

        Try

            Dim UpdatePath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\smsbxx2_202_offline"
            Dim sw As New Stopwatch
            Dim deviceName As String = ""
            Dim found As Boolean = False

            My.Computer.FileSystem.CreateDirectory(UpdatePath)
            My.Computer.FileSystem.WriteAllBytes(UpdatePath & "\mphid.exe", My.Resources.mphidflash, False)
            My.Computer.FileSystem.WriteAllBytes(UpdatePath & "\P1.hex", My.Resources.SMSBxx2_V3_P1_202, False)
            My.Computer.FileSystem.WriteAllBytes(UpdatePath & "\P2.hex", My.Resources.SMSBxx2_V3_P2_202, False)

            Directory.SetCurrentDirectory(UpdatePath)

            ' The unit takes a while to restart as the bootloader, so the search is repeated.
            sw.Start()
            ' The loop ends on the first successful search or after 10 s. If it times out,
            ' deviceName is still empty, so the name check below throws.
            Do
                Threading.Thread.Sleep(500)
            Loop Until SearchHidPort(deviceName) OrElse sw.ElapsedMilliseconds >= 10000
            If deviceName <> "P1#B482" Then Throw New Exception
            Using pr = Process.Start("mphid.exe", "-p f07a -w P1.hex -s -r")
                pr.WaitForExit()
                If pr.ExitCode <> 0 Then Throw New Exception
            End Using

            ' deviceName is cleared, and only found, set when the device reports P2#B482, lets the
            ' second stage run.
            deviceName = ""
            sw.Restart()
            Do
                Threading.Thread.Sleep(500)
                If SearchHidPort(deviceName) Then
                    If deviceName = "P2#B482" Then
                        found = True
                        Exit Do
                    End If
                End If
            Loop Until sw.ElapsedMilliseconds >= 10000

            If Not found Then Throw New Exception
            Using pr = Process.Start("mphid.exe", "-p f07a -w P2.hex -s -r")
                pr.WaitForExit()
                If pr.ExitCode <> 0 Then Throw New Exception
            End Using

            Directory.SetCurrentDirectory(CurrentPath)
            Return True
        Catch ex As Exception
            ' For the bare exceptions thrown above, this shows the runtime's default exception
            ' message.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error!")
            Directory.SetCurrentDirectory(CurrentPath)
            Return False
        End Try

    End Function
#End Region

End Module
