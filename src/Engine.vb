' Copies items from DvApi32 archive folders into target folders of numbered .eml files, one file
' per item. Mail, fax and voice items become MIME messages, while appointments, tasks and contacts
' become messages carrying an iCalendar or vCard body part. Migrate drives the run: it logs on,
' lists the source folders, picks a target kind per folder, prepares each target with
' InitializeKerioFolder or InitializeDataFolder, and hands each item to MigrateObject,
' MigrateReminder or MigrateAdressObject. Those writers share class fields: oArchive names the
' current folder in their error logs, temppath holds scratch files, and KerioObjectNummer gives
' the next file number, which InitializeKerioFolder resets and each successful write advances.
' Failures of single items are logged and skipped, while logon or folder setup failures end
' Migrate with False.
Imports MailBee
Imports MailBee.Mime

''' <summary>
''' Keeps its DvApi32 session, the file counter and the list of prepared target folders in fields
''' between calls. Nothing resets KerioDestinationFolders, so a second Migrate on the same instance
''' also writes index.bad into the folders of earlier runs.
''' </summary>
Public Class Engine

    'Speichervariablen für David
    Private oApp As DvApi32.IApplication
    ''' <summary>
    ''' Account returned by the logon in Migrate; it resolves folder IDs to archives and supplies
    ''' the root under which the spool directory is built.
    ''' </summary>
    Private oAcc As DvApi32.Account
    ''' <summary>
    ''' Archive currently being migrated. Migrate reassigns it for each folder, and the error
    ''' handler of every Migrate* writer reads oArchive.FullPath to name the folder, so those
    ''' writers rely on Migrate having set it first.
    ''' </summary>
    Private oArchive As DvApi32.Archive
    ''' <summary>
    ''' Item collection of the current archive; the item loop in Migrate reads it by zero-based
    ''' index from 0 to Count - 1.
    ''' </summary>
    Private oMessageItems As DvApi32.MessageItems
    ''' <summary>
    ''' Holds the item the loop in Migrate is about to hand on; the writers receive it as a
    ''' parameter and keep their own typed view of it in the fields that follow.
    ''' </summary>
    Private oMessageitem As DvApi32.MessageItem
    ''' <summary>
    ''' Each typed field is filled by the writer for that item type through an implicit conversion
    ''' from the generic item, and holds only the last item that writer handled.
    ''' </summary>
    Private oMailItem As DvApi32.MailItem
    Private ofaxitem As DvApi32.FaxItem
    Private ovoiceitem As DvApi32.VoiceItem
    Private ocalendaritem As DvApi32.CalendarItem
    Private oadressitem As DvApi32.AddressItem
    Private oadressbook As DvApi32.AddressBook
    Private oadress As DvApi32.Address
    Private otaskitem As DvApi32.TaskItem

    ''' <summary>
    ''' Base path shared by all three logs; each log method appends its own suffix (.log, .err,
    ''' .logma). Migrate sets it first, so any line written before a Migrate call goes to a file
    ''' named only by the suffix, because an unset String concatenates as empty.
    ''' </summary>
    Private _Logfile As String
    ''' <summary>
    ''' Scratch directory for converted or copied attachments. Migrate builds it as the account root
    ''' plus a fixed spool subpath ending in a backslash, so writers append a bare file name to it.
    ''' </summary>
    Private temppath As String
    ''' <summary>
    ''' Number of the next .eml file. Writers format it with eight digits, so 42 becomes
    ''' 00000042.eml under #msgs. It advances only after a file has been written.
    ''' InitializeKerioFolder resets it from the files already present, while InitializeDataFolder
    ''' leaves it where the previous folder left it.
    ''' </summary>
    Private KerioObjectNummer As Integer = 1
    ''' <summary>
    ''' Every target folder prepared by either Initialize method, in order of preparation. At the
    ''' end of Migrate each entry gets the reindex marker when control files are enabled. Duplicates
    ''' are not filtered, so a folder prepared twice appears twice.
    ''' </summary>
    Private KerioDestinationFolders As New List(Of String)

    ''' <summary>
    ''' With Ansi marshalling, the native call fills the passed buffer with a file path: a ByVal
    ''' String goes out as that buffer, and what the call writes there is copied back.
    ''' </summary>
    Private Declare Ansi Function DVEmlFromMailItem Lib "DvApi32" (ByVal oMailItem As DvApi32.MailItem, ByVal strFileName As String) As Long

    ''' <summary>
    ''' Target kind for a folder. Auto is resolved per folder from the archive's display type.
    ''' Reminder is used only when passed in, never by that resolution, and it sends every item
    ''' through MigrateReminder.
    ''' </summary>
    Public Enum Datentyp
        Mail = 1
        Task = 2
        Calendar = 3
        Adress = 4
        Auto = 5
        Note = 6
        Reminder = 7

    End Enum
    ''' <summary>
    ''' Appends one line to the process log, prefixed with the local date and time. The file is
    ''' opened and closed on each call, so every line is on disk at once. Any failure, such as an
    ''' unset or unwritable path, is swallowed, so logging never stops a migration.
    ''' </summary>
    Public Function WriteProcessLog(ByVal Message As String)
        Try
            Dim foStream As IO.StreamWriter = New IO.StreamWriter(_Logfile & ".log", True)
            foStream.WriteLine(My.Computer.Clock.LocalTime.ToShortDateString & " " & My.Computer.Clock.LocalTime.ToLongTimeString & " " & Message)
            foStream.Close()
        Catch ex As Exception
            'Programm fortsetzen
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as WriteProcessLog, but into the .err file. It is used for failures that end
    ''' Migrate: logon, folder setup and the index marker.
    ''' </summary>
    Public Function WriteErrorLog(ByVal Message As String)
        Try
            Dim foStream As IO.StreamWriter = New IO.StreamWriter(_Logfile & ".err", True)
            foStream.WriteLine(My.Computer.Clock.LocalTime.ToShortDateString & " " & My.Computer.Clock.LocalTime.ToLongTimeString & " " & Message)
            foStream.Close()
        Catch ex As Exception
            'Programm fortsetzen
        End Try
    End Function
    ''' <summary>
    ''' Same pattern again, into the .logma file. That file collects per-item details: skipped
    ''' items, failed conversions and recurrence rules that could not be carried over.
    ''' </summary>
    Public Function WriteExceptionLog(ByVal Message As String)
        Try
            Dim foStream As IO.StreamWriter = New IO.StreamWriter(_Logfile & ".logma", True)
            foStream.WriteLine(My.Computer.Clock.LocalTime.ToShortDateString & " " & My.Computer.Clock.LocalTime.ToLongTimeString & " " & Message)
            foStream.Close()
        Catch ex As Exception
            'Programm fortsetzen
        End Try
    End Function

    ''' <summary>
    ''' Runs one migration. It returns False as soon as logon, folder setup or the index-marker
    ''' cleanup fails, while failures of single items are only logged. DavidSourceFolder is an
    ''' archive ID, and with IncludeSubfolders it is also walked as a file system directory.
    ''' DemoMode caps the items per folder. NoKerioFiles swaps full target setup for plain #msgs
    ''' folders and skips the index markers.
    ''' </summary>
    Public Function Migrate(ByVal DavidSourceFolder As String, ByVal KerioDestinationFolder As String, ByVal Datentyp As Engine.Datentyp, ByVal IncludeSubfolders As Boolean, ByVal LogFile As String, ByVal DemoMode As Boolean, Optional ByVal NoKerioFiles As Boolean = False) As Boolean

        ' Must be set before the first log call below, or the header lines would go to a file
        ' without the chosen base name.
        _Logfile = LogFile

        WriteProcessLog("")
        WriteProcessLog("--------------------------------------------------------------------------------------------------------------------------------------")
        WriteProcessLog(" Migration übergebene Parameter ...")
        WriteProcessLog(" Quelle      : " & DavidSourceFolder)
        WriteProcessLog(" Ziel        : " & KerioDestinationFolder)
        WriteProcessLog(" Datentyp    : " & Datentyp.ToString)
        WriteProcessLog(" Unterordner : " & IncludeSubfolders.ToString)
        WriteProcessLog("--------------------------------------------------------------------------------------------------------------------------------------")

        'Anmeldung an der DavidAPI
        Try

            WriteProcessLog("Anmeldung an David API")
            ' Creates the API object late-bound by its ProgID and sets the main-instance login
            ' option. Any COM error here lands in the Catch and ends the migration with False.
            oApp = CreateObject("DVOBJAPILib.DvISEApi")
            oApp.LoginOptions = DvApi32.DvLoginOptions.dvLoginMainInstance

            ' Logs on with empty credential arguments and the NOAUTH option; the returned account
            ' is used for all later archive lookups.
            oAcc = oApp.Logon("", "", "", "", "", "NOAUTH")

            WriteProcessLog("Anmeldung erfolgreich")

            ' Resolves the root archive and creates the spool directory under the account root.
            ' Both steps run inside the Try, so a bad source ID or an unwritable root also ends
            ' the run with False before any folder is touched.
            oArchive = oAcc.ArchiveFromID(DavidSourceFolder)
            temppath = oAcc.DavidRoot & "\GoodByeDavid\Spool\"
            If Not IO.Directory.Exists(temppath) Then
                IO.Directory.CreateDirectory(temppath)
            End If
        Catch ex As Exception
            WriteErrorLog("Fehler bei der DVAPI Anmeldung :" & Err.Description)
            Return False
        End Try

        ' FullPath of the starting archive. Cutting this prefix from each folder's FullPath yields
        ' the suffix that is appended to the target name.
        Dim Quellroot As String = oArchive.FullPath

        ' With subfolders, the source ID is walked as a directory tree, and every directory path
        ' found, including the start itself, becomes one folder ID. Without subfolders, only the
        ' given ID is processed.
        Dim Folders As New List(Of String)
        Select Case IncludeSubfolders
            Case True
                Folders = FileHelper.GetFilesRecursive(DavidSourceFolder)
                For Each Item As String In Folders
                    WriteProcessLog("Ermittelte Unterverzeichnis(e): " & Item)
                Next
            Case False
                Folders.Add(DavidSourceFolder)
        End Select

        For Each Folder As String In Folders

            ' Each listed path is resolved as an archive ID again. The field is overwritten, so
            ' the error logs of the writers always name the folder of this iteration.
            oArchive = oAcc.ArchiveFromID(Folder)

            ' Auto picks the target kind from the archive's display type: contacts to Adress,
            ' events to Calendar, mail, fax and voice to Mail, tasks and SMS to Task, notes to
            ' Note. A display type outside this list leaves _Datentyp at Auto, which no branch of
            ' the item loop handles. The folder's items then move the progress bar, but none is
            ' written.
            Dim _Datentyp As Datentyp = Engine.Datentyp.Auto
            If Datentyp = Engine.Datentyp.Auto Then
                Select Case oArchive.DisplayType
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayContacts
                        _Datentyp = Engine.Datentyp.Adress
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayEvents
                        _Datentyp = Engine.Datentyp.Calendar
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayMail
                        _Datentyp = Engine.Datentyp.Mail
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayTasks
                        _Datentyp = Engine.Datentyp.Task
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayNotes
                        _Datentyp = Engine.Datentyp.Note
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayFaxes
                        _Datentyp = Engine.Datentyp.Mail
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplaySMS
                        _Datentyp = Engine.Datentyp.Task
                    Case DvApi32.DvArchiveDisplayTypes.dvArchiveDisplayVoice
                        _Datentyp = Engine.Datentyp.Mail
                End Select
            Else
                _Datentyp = Datentyp
            End If

            ' Builds the target path by cutting the root's FullPath out of this folder's FullPath
            ' and flattening the rest with underscores. Example: root Post and folder
            ' Post\Eingang\2010 give \Eingang\2010, then _Eingang_2010, so the target is
            ' KerioDestinationFolder plus _Eingang_2010 with no separator. The root folder itself
            ' yields an empty suffix and uses the target unchanged.
            Dim Quelle As String = oArchive.FullPath
            Dim Ziel As String = ""
            Dim SubName As String = Quelle.Replace(Quellroot, "").Replace("\", "_")
            If SubName = "" Then
                Ziel = KerioDestinationFolder
            Else
                Ziel = KerioDestinationFolder & SubName
            End If
            ' Forward slashes become backslashes before the path is checked and passed to file
            ' system calls.
            Ziel = Ziel.Replace("/", "\")
            Ziel = CheckDestinationPathforKerio(Ziel)

            WriteProcessLog("")
            WriteProcessLog("--------------------------------------------------------------------------------------------------------------------------------------")
            WriteProcessLog(" Ordnermigration gestartet ...")
            WriteProcessLog(" Quellordner Displayname  :" & oArchive.FullPath)
            WriteProcessLog(" Quellordner Realname     :" & oArchive.ID)
            WriteProcessLog(" Zielordner               :" & Ziel)
            WriteProcessLog(" Zieldatentyp             :" & _Datentyp.ToString)
            ' AllItems.Count is logged even for contact folders, whose entries are then taken from
            ' the address book instead.
            WriteProcessLog(" Anzahl Objekte im Ordner :" & oArchive.AllItems.Count.ToString)
            WriteProcessLog(" Keine Kerio Steuerdateien:" & NoKerioFiles.ToString)
            WriteProcessLog("--------------------------------------------------------------------------------------------------------------------------------------")

            ' Prepares the target before any item is written. A failure ends the whole run with
            ' False, leaving folders already migrated in place and writing no index markers.
            If Not NoKerioFiles Then
                If InitializeKerioFolder(Ziel, _Datentyp) Then

                Else
                    Return False
                End If
            Else
                If InitializeDataFolder(Ziel, _Datentyp) Then

                Else
                    Return False
                End If

            End If

            ' Contacts come from the archive's address book rather than its item list, so they
            ' take a separate loop that calls MigrateAdressObject.
            If _Datentyp = Engine.Datentyp.Adress Then
                oadressbook = oArchive.AddressBook

                ' A new progress window is shown for each folder and closed when the folder is
                ' done. Refresh forces a repaint after each label change.
                Dim foDialog As New Form1
                foDialog.Show()
                foDialog.ProgressBar1.Maximum = oadressbook.Count
                foDialog.Quelle.Text = oArchive.FullPath
                foDialog.Ziel.Text = Ziel
                foDialog.Datentyp.Text = _Datentyp.ToString
                foDialog.Label1.Text = "Fortschritt - Nachricht " & foDialog.ProgressBar1.Value.ToString & " von " & foDialog.ProgressBar1.Maximum.ToString
                foDialog.Refresh()
                ' In demo mode the counter is checked before it is raised, so counts 0 through 5
                ' pass. Six addresses are written, and the seventh iteration exits.
                Dim iDLoopcount As Integer = 0
                For Each oadress As DvApi32.Address In oadressbook
                    Try
                        If DemoMode Then
                            If iDLoopcount > 5 Then
                                Exit For
                            Else
                                iDLoopcount = iDLoopcount + 1
                            End If
                        End If

                        foDialog.Label1.Text = "Fortschritt - Nachricht " & foDialog.ProgressBar1.Value.ToString & " von " & foDialog.ProgressBar1.Maximum.ToString
                        foDialog.Refresh()
                        foDialog.ProgressBar1.Value = foDialog.ProgressBar1.Value + 1
                    Catch ex As Exception

                    End Try
                    ' Called outside the Try, so it runs even if the progress update failed;
                    ' MigrateAdressObject logs its own failures.
                    MigrateAdressObject(oadress, Ziel)
                Next
                foDialog.Close()
            Else
                ' The maximum is one above the item count, so the bar never reaches its end inside
                ' the loop. The label shows the value before it is raised: for ten items the first
                ' label reads 0 von 11.
                oMessageItems = oArchive.AllItems
                Dim foDialog As New Form1
                foDialog.Show()
                foDialog.ProgressBar1.Maximum = oMessageItems.Count + 1
                foDialog.Quelle.Text = oArchive.FullPath
                foDialog.Ziel.Text = Ziel
                foDialog.Datentyp.Text = _Datentyp.ToString
                foDialog.Label1.Text = "Fortschritt - Nachricht " & foDialog.ProgressBar1.Value.ToString & " von " & foDialog.ProgressBar1.Maximum.ToString
                foDialog.Refresh()
                Dim iDLoopcount As Integer = 0
                For i As Integer = 0 To oMessageItems.Count - 1
                    Try

                        ' Items are fetched by zero-based index. An error while fetching or
                        ' updating progress is swallowed by the outer or inner Try, and the loop
                        ' moves on to the next index.
                        oMessageitem = oMessageItems.Item(i)
                        ' Here the counter is raised before the check, so items 1 to 5 are
                        ' processed and the sixth exits. Demo mode gives five items per folder,
                        ' one fewer than the address loop.
                        iDLoopcount = iDLoopcount + 1
                        If DemoMode Then
                            If iDLoopcount > 5 Then Exit For
                        End If

                        Try
                            foDialog.Label1.Text = "Fortschritt - Nachricht " & foDialog.ProgressBar1.Value.ToString & " von " & foDialog.ProgressBar1.Maximum.ToString
                            foDialog.Refresh()
                            foDialog.ProgressBar1.Value = foDialog.ProgressBar1.Value + 1
                        Catch ex As Exception

                        End Try

                        Try

                            ' Only item types that fit the folder's target kind are migrated; all
                            ' others are logged to both logs with folder, target kind and subject,
                            ' then skipped. Mail accepts mail, fax and voice items, Calendar
                            ' accepts only appointments, and Task accepts only the newsgroup-post
                            ' type, which MigrateObject sends to MigrateTaskObject.
                            Select Case _Datentyp
                                Case Engine.Datentyp.Mail
                                    Select Case oMessageitem.Type
                                        Case DvApi32.DvItemTypes.dvItemTypeMail
                                            MigrateObject(oMessageitem, Ziel)
                                        Case DvApi32.DvItemTypes.dvItemTypeFax
                                            MigrateObject(oMessageitem, Ziel)
                                        Case DvApi32.DvItemTypes.dvItemTypeVoice
                                            MigrateObject(oMessageitem, Ziel)
                                        Case Else
                                            ' The subject is read in its own Try because the item
                                            ' may not expose one; the fallback line keeps the log
                                            ' record complete.
                                            WriteProcessLog("1 Objekt mit falschem Zieldatenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("1 Objekt mit falschem Datenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                                            WriteExceptionLog("Zieldatentyp: " & _Datentyp.ToString)
                                            Try
                                                WriteExceptionLog("Betreff     : " & oMessageitem.Subject.ToString)
                                            Catch ex As Exception
                                                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                                            End Try
                                            WriteExceptionLog("")
                                    End Select

                                Case Engine.Datentyp.Calendar
                                    Select Case oMessageitem.Type
                                        Case DvApi32.DvItemTypes.dvItemTypeAppointment
                                            MigrateObject(oMessageitem, Ziel)
                                        Case Else
                                            WriteProcessLog("1 Objekt mit falschem Zieldatenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("1 Objekt mit falschem Datenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                                            WriteExceptionLog("Zieldatentyp: " & _Datentyp.ToString)
                                            Try
                                                WriteExceptionLog("Betreff     : " & oMessageitem.Subject.ToString)
                                            Catch ex As Exception
                                                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                                            End Try
                                            WriteExceptionLog("")
                                    End Select
                                Case Engine.Datentyp.Note
                                    Select Case oMessageitem.Type
                                        Case DvApi32.DvItemTypes.dvItemTypeTask

                                        Case Else
                                            WriteProcessLog("1 Objekt mit falschem Zieldatenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("1 Objekt mit falschem Datenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                                            WriteExceptionLog("Zieldatentyp: " & _Datentyp.ToString)
                                            Try
                                                WriteExceptionLog("Betreff     : " & oMessageitem.Subject.ToString)
                                            Catch ex As Exception
                                                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                                            End Try
                                            WriteExceptionLog("")
                                    End Select

                                Case Engine.Datentyp.Task
                                    Select Case oMessageitem.Type
                                        Case DvApi32.DvItemTypes.dvItemTypeNewsgroupPost
                                            MigrateObject(oMessageitem, Ziel)
                                        Case Else
                                            WriteProcessLog("1 Objekt mit falschem Zieldatenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("1 Objekt mit falschem Datenyp '" & oMessageitem.Type.ToString & "' verworfen")
                                            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                                            WriteExceptionLog("Zieldatentyp: " & _Datentyp.ToString)
                                            Try
                                                WriteExceptionLog("Betreff     : " & oMessageitem.Subject.ToString)
                                            Catch ex As Exception
                                                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                                            End Try
                                            WriteExceptionLog("")
                                    End Select

                                ' Reminder applies no type filter here; MigrateReminder itself
                                ' logs and skips types other than fax, voice and mail.
                                Case Engine.Datentyp.Reminder
                                    MigrateReminder(oMessageitem, Ziel)

                            End Select
                        Catch ex As Exception
                            ' Any exception that escapes a writer ends here. It is logged with
                            ' Err.Description, and the loop continues with the next item.
                            WriteExceptionLog("Leeres Messageitem übersprungen" & Err.Description)
                        End Try

                    Catch ex As Exception

                    End Try

                Next
                foDialog.Close()

            End If


        Next

        ' After all folders are done, every registered target gets an index.bad text file asking
        ' for a reindex, and its index.fld is removed. A failure while deleting returns False and
        ' stops this loop for the remaining folders.
        If Not NoKerioFiles Then

            For Each Item As String In KerioDestinationFolders
                IO.File.WriteAllText(Item & "\index.bad", "Please reindex. Bye Bye David " & My.Computer.Clock.LocalTime.ToString)
                Try
                    If IO.File.Exists(Item & "\index.fld") Then IO.File.Delete(Item & "\index.fld")
                Catch ex As Exception
                    WriteErrorLog("Fehler beim erstellen der index.bad im Ordner '" & Item & "' " & Err.Description)
                    Return False
                End Try

            Next

        End If

        WriteProcessLog("Ordnermigration abgeschlossen")

        ' Returns True even when single items failed; those failures appear only in the .logma
        ' file.
        Return True

    End Function
    ''' <summary>
    ''' Returns the path unchanged; Migrate passes every target path through it before use.
    ''' </summary>
    Private Function CheckDestinationPathforKerio(ByVal Inputpath As String) As String

        Return Inputpath

    End Function
    ''' <summary>
    ''' Writes one item as a reminder: a message whose subject starts with Wiedervorlage and which
    ''' holds a VTODO with an alarm, a plain-text summary and the original content as an attachment.
    ''' Fax, voice and mail items each fill Betreff, Dtstart, Body, Attachement and AttName. Any
    ''' other type is logged and skipped without using a file number.
    ''' </summary>
    Private Function MigrateReminder(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String)
        Dim Betreff As String = ""
        Dim Attachement As String = ""
        Dim Body As String = ""
        Dim Dtstart As String = ""
        Dim AttName As String = ""
        MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"

        'Speicherort vorbereiten
        Dim Destination As String = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"

        ' The destination name is taken from the current counter before the Try, so an item that
        ' fails leaves that number free for the next item.
        Try
            'ObjekttypItem initialisieren
            Select Case Messageitem.Type

                ' The fax image is converted straight into a new PDF in the spool directory under
                ' a GUID name, so repeated items never share a file. Dtstart and the body lines
                ' come from the item's StatusTime, SRFrom and RoutingID fields.
                Case DvApi32.DvItemTypes.dvItemTypeFax
                    ofaxitem = Messageitem
                    Attachement = temppath & Guid.NewGuid.ToString & ".pdf"
                    Dim PDFLib As New PDFTech.PDFDocument(Attachement)
                    PDFTech.PDFDocument.License = "YOUR-PDFTECH-LICENSE-KEY"
                    PDFLib.TiffToPDF(ofaxitem.Image.ToString)
                    PDFLib.Save()

                    Betreff = "Telefax: " & ofaxitem.Subject
                    AttName = "Telefax.pdf"
                    Dtstart = ofaxitem.Fields.Item("StatusTime").Value
                    Body += "-----------------------------------------------------" & vbCrLf
                    Body += "Faxnachricht" & vbCrLf
                    Body += "-----------------------------------------------------" & vbCrLf & vbCrLf
                    Body += "Absender : " & ofaxitem.Fields.Item("SRFrom").Value & vbCrLf
                    Body += "Empfaenger: " & ofaxitem.Fields.Item("RoutingID").Value & vbCrLf
                    Body += "Datum   : " & ofaxitem.Fields.Item("StatusTime").Value & vbCrLf


                ' The voice item's content path is attached directly, without a spool copy.
                Case DvApi32.DvItemTypes.dvItemTypeVoice
                    ovoiceitem = Messageitem
                    Attachement = ovoiceitem.Content.ToString
                    Betreff = "Sprachnachricht: " & ovoiceitem.Subject

                    Dtstart = ovoiceitem.Fields.Item("StatusTime").Value
                    Body += "-----------------------------------------------------" & vbCrLf
                    Body += "Sprachnachricht" & vbCrLf
                    Body += "-----------------------------------------------------" & vbCrLf & vbCrLf
                    Body += "Absender : " & ovoiceitem.Fields.Item("SRFrom").Value & vbCrLf
                    Body += "Empfaenger: " & ovoiceitem.Fields.Item("RoutingID").Value & vbCrLf
                    Body += "Datum   : " & ovoiceitem.Fields.Item("StatusTime").Value & vbCrLf
                    AttName = "Sprachnachricht.wav"
                ' Mail items are exported to a file by the native call. A zero return ends the
                ' function with nothing written and the counter unchanged.
                Case DvApi32.DvItemTypes.dvItemTypeMail
                    oMailItem = Messageitem
                    ' 260 spaces give the native call room for a path of that length.
                    Dim buffer As String = Space(260)
                    Dim Gelesen As Long = 0
                    Dim Puffer As String = ""

                    If DVEmlFromMailItem(oMailItem, buffer) Then
                        ' Copies characters up to the first NUL, or stops when index 259 is
                        ' reached, so at most 259 characters are taken. Example: a buffer holding
                        ' a 20-character path followed by a NUL yields exactly that path.
                        While Not (Asc(buffer.Substring(Gelesen, 1)) = 0 Or Gelesen = buffer.Length - 1)
                            Puffer &= buffer.Substring(Gelesen, 1)
                            Gelesen = Gelesen + 1
                        End While
                    Else
                        Exit Function
                    End If
                    Attachement = Puffer
                    AttName = "Email.eml"
                    Betreff = oMailItem.Subject.ToString
                    Dtstart = oMailItem.Fields.Item("StatusTime").Value
                    Body += "-----------------------------------------------------" & vbCrLf
                    Body += "Emailnachricht" & vbCrLf
                    Body += "-----------------------------------------------------" & vbCrLf & vbCrLf
                    Body = Body & "Absender : " & oMailItem.From.EMail.ToString & vbCrLf
                    Body = Body & "Empfaenger: " & oMailItem.To.ToString & vbCrLf
                    Body += "Datum   : " & oMailItem.Fields.Item("StatusTime").Value & vbCrLf

                ' Types other than fax, voice and mail are logged under the fixed target name
                ' Reminder, and the function exits before any file is created.
                Case Else
                    WriteProcessLog("1 Objekt mit falschem Zieldatenyp '" & Messageitem.Type.ToString & "' verworfen")
                    WriteExceptionLog("1 Objekt mit falschem Datenyp '" & Messageitem.Type.ToString & "' verworfen")
                    WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                    WriteExceptionLog("Zieldatentyp: Reminder")
                    Try
                        WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
                    Catch ex As Exception
                        WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                    End Try
                    WriteExceptionLog("")
                    Exit Function
            End Select

            Dim foMailMessage As New MailBee.Mime.MailMessage
            'Betreffzeile
            foMailMessage.Subject = "Wiedervorlage " & Betreff
            'Generate iCal object
            Dim calendar As New iCal.iCalendar
            'Create new task
            Dim task As iCal.Todo = calendar.Create(Of iCal.Todo)()

            ' Dtstart is parsed with Date.Parse under the current culture, so a StatusTime text in
            ' another format throws and the item is logged as failed. The creation time is the
            ' moment of migration, not the time of the source item.
            task.Start = New iCal.iCalDateTime(Date.Parse(Dtstart))
            task.Created = New iCal.iCalDateTime(My.Computer.Clock.LocalTime)
            ' Set task summary
            task.Summary = Body

            ' Mark task as started, so that alarm will trigger
            task.Status = iCal.TodoStatus.InProcess

            ' Duration and trigger are both five minutes here. The trigger offset is positive,
            ' unlike the negative offsets built for appointments and tasks.
            Dim alarm As New iCal.Alarm()
            alarm.Duration = New TimeSpan(0, 5, 0)
            alarm.Trigger = New iCal.Trigger(New TimeSpan(0, 5, 0))
            ' Set the action to be taken when the alarm triggers ("Reminder")
            alarm.Action = iCal.AlarmAction.Display
            alarm.Description = "Reminder"

            ' Add the alarm to our task
            task.Alarms.Add(alarm)

            ' serialize task to string
            Dim serializer As New iCal.Serialization.iCalendar.iCalendarSerializer()
            foMailMessage.XMailer = "GoodByeDavid Migration"
            ' The serialized calendar goes in as its own text/calendar body part next to the
            ' plain-text body. No transfer encoding is requested for the plain or HTML parts.
            foMailMessage.BodyParts.Add("text/calendar; component=""vtodo""; method=""PUBLISH""; charset=""utf-8""").Text = serializer.SerializeToString(calendar)
            foMailMessage.BodyPlainText = Body
            foMailMessage.MailTransferEncodingPlain = MailTransferEncoding.None
            foMailMessage.MailTransferEncodingHtml = MailTransferEncoding.None

            ' The attachment is added by file path, so the file must still exist at this point; it
            ' is removed only after SaveMessage.
            foMailMessage.Attachments.Add(Attachement, AttName)

            foMailMessage.SaveMessage(Destination)
            ' The fax's PDF and the mail's export are temporary files; a voice item's content is
            ' its source file and stays.
            If Messageitem.Type <> DvApi32.DvItemTypes.dvItemTypeVoice Then IO.File.Delete(Attachement)

            ' Advanced only on success, after the file is saved and cleaned up; the Catch below
            ' leaves the number for the next item.
            KerioObjectNummer += 1
        Catch ex As Exception
            ' The whole handler is wrapped, so a failure while logging cannot escape
            ' MigrateReminder.
            Try
                WriteProcessLog("Fehler beim übertragen 1 Objektes")
                WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                WriteExceptionLog("Zieldatentyp: Reminder")
                Try
                    WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
                Catch ex1 As Exception
                    WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                End Try

                WriteExceptionLog(ex.Message)
                WriteExceptionLog("")
            Catch
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Routes one item by its type to the matching writer; types not listed are dropped without a
    ''' log line. Callers in Migrate ignore its result.
    ''' </summary>
    Private Function MigrateObject(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String) As Boolean
        Select Case Messageitem.Type
            Case DvApi32.DvItemTypes.dvItemTypeAppointment
                MigrateCalendarObject(Messageitem, KerioDestinationFolder)
            Case DvApi32.DvItemTypes.dvItemTypeMail
                MigrateEmailObject(Messageitem, KerioDestinationFolder)
            Case DvApi32.DvItemTypes.dvItemTypeFax
                MigrateFaxObject(Messageitem, KerioDestinationFolder)
            Case DvApi32.DvItemTypes.dvItemTypeNewsgroupPost
                MigrateTaskObject(Messageitem, KerioDestinationFolder)
            Case DvApi32.DvItemTypes.dvItemTypeVoice
                MigrateVoiceObject(Messageitem, KerioDestinationFolder)

        End Select

    End Function

    ''' <summary>
    ''' Copies a mail item as the .eml file produced by the native export, after filling in an empty
    ''' To header, and can also drop a second copy into a parallel folder. Returns True only when
    ''' the copy and its file times have been set; every failure is logged and yields False.
    ''' </summary>
    Private Function MigrateEmailObject(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String) As Boolean

        Dim mitBen As Boolean = False
        Dim Benutznam As String = ""

        ' An optional settings file in the application directory enables the second copy. It is
        ' read again for every mail item.
        Dim initFile As String = My.Application.Info.DirectoryPath & "\inoxision.dat"

        Dim ValueTransfer As String = ""

        'Initialisierung des Inoxision Formates prüfen
        Try

            ' The content, with line breaks removed, is split at |: abc|xyz gives ValueTransfer
            ' abc and Benutznam xyz. mitBen is set last, so a file without a second part throws at
            ' values(1) and leaves the second copy off.
            If IO.File.Exists(initFile) Then
                Dim values = IO.File.ReadAllText(initFile).Replace(vbCrLf, "").Split("|"c)
                ValueTransfer = values(0)
                Benutznam = values(1)
                mitBen = True
            End If
        Catch ex As Exception
            WriteExceptionLog("Zieldatentyp: Mail")
            WriteExceptionLog("Modul: inoxisionExport")
            WriteExceptionLog(ex.Message)
        End Try

        'ObjekttypItem initialisieren
        Try

            ' Only mail items are handled; any other type falls through the empty Case Else and
            ' returns False without a log line.
            Select Case Messageitem.Type

                Case DvApi32.DvItemTypes.dvItemTypeMail
                    Try
                        oMailItem = Messageitem
                        Dim An As String = ""
                        ' When the item has no To text, its Destination property is used as the
                        ' recipient. If To itself cannot be read, the exception is swallowed and
                        ' An stays empty.
                        Try
                            If oMailItem.To = "" Then An = oMailItem.Destination
                        Catch ex As Exception
                        End Try
                        Dim Destination As String = ""
                        Dim buffer As String = Space(260)
                        Dim Gelesen As Long = 0
                        Dim Puffer As String = ""

                        ' The file name comes from the counter before the export, so a failed
                        ' export uses up no number.
                        Destination = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"
                        If DVEmlFromMailItem(oMailItem, buffer) Then
                            While Not (Asc(buffer.Substring(Gelesen, 1)) = 0 Or Gelesen = buffer.Length - 1)
                                Puffer &= buffer.Substring(Gelesen, 1)
                                Gelesen = Gelesen + 1
                            End While
                            ' The exported file is rewritten only when a recipient was recovered.
                            ' Lines are copied until the first one that starts with To:; a bare
                            ' To: line becomes To: plus that recipient, and the rest is appended
                            ' in one piece. A To: line that already has text is kept as it is, and
                            ' a file without any To: line is copied through line by line with CRLF
                            ' endings.
                            If An <> "" Then
                                Dim foStream As IO.StreamReader = New IO.StreamReader(Puffer)
                                Dim _fertig As Boolean = False
                                Dim foTargetData As String = ""
                                While Not (foStream.EndOfStream Or _fertig)
                                    Dim foLine As String = foStream.ReadLine
                                    If foLine.Trim = "To:" Then foLine = "To: " & An
                                    If foLine.StartsWith("To:") Then _fertig = True
                                    foTargetData = foTargetData & foLine & vbCrLf
                                End While
                                If _fertig Then foTargetData = foTargetData & foStream.ReadToEnd

                                foStream.Close()
                                ' The rewritten text replaces the export in place before it is
                                ' copied to the target.
                                IO.File.WriteAllText(Puffer, foTargetData)
                            End If

                            FileCopy(Puffer, Destination)

                            ' A debug.ini next to the executable switches on one log line per
                            ' written file; only the file's existence is checked.
                            If IO.File.Exists(My.Application.Info.DirectoryPath & "\debug.ini") Then
                                WriteProcessLog("Mail Zieldatei geschrieben: " & Destination)
                            End If
                            'InoxsionKorrektur
                            If mitBen Then
                                ' The second copy goes to the target path with ValueTransfer
                                ' replaced by Benutznam, both trimmed, under a GUID file name, so
                                ' it never overwrites another copy. Example: target D:\a\abc\Inbox
                                ' with abc|xyz gives D:\a\xyz\Inbox. If ValueTransfer does not
                                ' occur in the path, the copy lands in the target folder itself.
                                Dim tmpDestination As String = KerioDestinationFolder.Replace(ValueTransfer.Trim, Benutznam.Trim)
                                If Not IO.Directory.Exists(tmpDestination) Then
                                    IO.Directory.CreateDirectory(tmpDestination)
                                End If
                                tmpDestination = tmpDestination & "\" & Guid.NewGuid.ToString & ".eml"
                                FileCopy(Puffer, tmpDestination)
                            End If
                            'End Inoxision

                            IO.File.Delete(Puffer)
                        End If
                        ' File times are taken from StatusTime and set after the export branch. If
                        ' the export returned zero, no file exists at Destination, so these calls
                        ' throw, the item is logged as an access failure and the counter stays
                        ' put.
                        IO.File.SetCreationTime(Destination, Date.Parse(oMailItem.StatusTime))
                        IO.File.SetLastAccessTime(Destination, Date.Parse(oMailItem.StatusTime))
                        IO.File.SetLastWriteTime(Destination, Date.Parse(oMailItem.StatusTime))
                        KerioObjectNummer = KerioObjectNummer + 1
                        Return True
                    Catch ex As Exception
                        WriteProcessLog("Fehler beim übertragen 1 Objektes Zugriffsfehler")
                        WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                        WriteExceptionLog("Zieldatentyp: Mail")
                        Try
                            WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
                        Catch ex1 As Exception
                            WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
                        End Try

                        WriteExceptionLog(ex.Message)
                        WriteExceptionLog("")
                    End Try
                Case Else

            End Select
        Catch ex As Exception
            ' Reached only for failures outside the mail branch, such as reading Messageitem.Type.
            WriteProcessLog("Fehler beim übertragen 1 Objektes")
            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
            WriteExceptionLog("Zieldatentyp: Mail")
            Try
                WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
            Catch ex1 As Exception
                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
            End Try

            WriteExceptionLog(ex.Message)
            WriteExceptionLog("")
        End Try


    End Function

    ''' <summary>
    ''' Converts an appointment into a message with one VEVENT body part carrying times, all-day
    ''' flag, text, location, priority, busy status, reminder, recurrence, privacy and attachments.
    ''' Other item types are ignored. Any failure outside the recurrence block discards the item and
    ''' is logged.
    ''' </summary>
    Private Function MigrateCalendarObject(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String) As Boolean

        MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"

        'ObjekttypItem initialisieren
        Try

            Select Case Messageitem.Type

                Case DvApi32.DvItemTypes.dvItemTypeAppointment

                    ' A failure inside this Try is handed on to the outer Catch, which logs it. The
                    ' number advances only after the save and all three file times have succeeded.
                    Try
                        ocalendaritem = Messageitem
                        Dim Destination As String = ""
                        Destination = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"

                        Dim foMailMessage As New MailBee.Mime.MailMessage
                        foMailMessage.Subject = ocalendaritem.Subject

                        Dim Calender As New iCal.iCalendar
                        Dim event_component As iCal.Event = Calender.Create(Of iCal.Event)()

                        ' Terminbeginn
                        event_component.Start = New iCal.iCalDateTime(Date.Parse(ocalendaritem.StartTime.ToString))
                        ' Terminende
                        event_component.End = New iCal.iCalDateTime(Date.Parse(ocalendaritem.StopTime.ToString))
                        ' Allday Checkbox
                        event_component.IsAllDay = ocalendaritem.AllDayEvent
                        ' Terminsubject
                        event_component.Summary = ocalendaritem.Subject
                        ' Aufgabenbeschreibung
                        event_component.Description = ocalendaritem.BodyText.PlainText
                        ' Ort
                        event_component.Location = ocalendaritem.Location
                        ' Priorität
                        event_component.Priority = ocalendaritem.Options.Priority

                        ' Only busy and free become the X-MICROSOFT-CDO-BUSYSTATUS property; other
                        ' show-as values add nothing.
                        Select Case ocalendaritem.ShowAs
                            Case DvApi32.DvShowAsType.dvBusyShowAsType
                                event_component.AddProperty("X-MICROSOFT-CDO-BUSYSTATUS", "BUSY")
                            Case DvApi32.DvShowAsType.dvFreeShowAsType
                                event_component.AddProperty("X-MICROSOFT-CDO-BUSYSTATUS", "FREE")
                        End Select

                        ' Erinnerung
                        If ocalendaritem.Reminder >= 0 Then
                            ' A negative Reminder means no alarm. From 0 up, the value becomes the
                            ' alarm's duration in minutes and its offset before the start. Example:
                            ' 15 gives a trigger 15 minutes before the start.
                            Dim alarm As New iCal.Alarm()
                            alarm.Duration = New TimeSpan(0, ocalendaritem.Reminder, 0)
                            alarm.Trigger = New iCal.Trigger(New TimeSpan(0, -ocalendaritem.Reminder, 0))
                            alarm.Action = iCal.AlarmAction.Display
                            alarm.Description = "Reminder"
                            event_component.Alarms.Add(alarm)
                        End If

                        ' Recurrence is translated in its own Try, so a pattern that cannot be
                        ' read is logged and the appointment is still saved, without a rule.
                        Try
                            ' Wiederhohlungen und Turnus aufgabe
                            If ocalendaritem.IsRecurring Then

                                Dim recurrence As New iCal.RecurrencePattern
                                recurrence.RestrictionType = iCal.RecurrenceRestrictionType.RestrictSecondly

                                Select Case ocalendaritem.RecurrencePattern.RecurrenceType
                                    ' Daily patterns carry either an interval of every N days or a
                                    ' weekday mask that DecodeDays turns into BYDAY. Weekly
                                    ' patterns carry both.
                                    Case DvApi32.DvRecurrenceType.dvDailyApptRecType
                                        'täglich
                                        recurrence.Frequency = iCal.FrequencyType.Daily
                                        Select Case ocalendaritem.RecurrencePattern.RecurrenceSubType
                                            Case DvApi32.DvRecurrenceSubType.dvDailyEveryType
                                                recurrence.Interval = ocalendaritem.RecurrencePattern.Interval
                                            Case DvApi32.DvRecurrenceSubType.dvDailyWeekdaysType
                                                recurrence.ByDay = DecodeDays(ocalendaritem.RecurrencePattern.DayOfWeekMask)
                                        End Select
                                    Case DvApi32.DvRecurrenceType.dvWeeklyApptRecType
                                        'wöchentlich
                                        recurrence.Frequency = iCal.FrequencyType.Weekly
                                        recurrence.Interval = ocalendaritem.RecurrencePattern.Interval
                                        recurrence.ByDay = DecodeDays(ocalendaritem.RecurrencePattern.DayOfWeekMask)

                                    Case DvApi32.DvRecurrenceType.dvMonthlyApptRecType

                                        'monatlich
                                        recurrence.Frequency = iCal.FrequencyType.Monthly
                                        Select Case ocalendaritem.RecurrencePattern.RecurrenceSubType
                                            ' Monthly by day of month sets the interval and
                                            ' BYMONTHDAY, for example day 15 every 2 months. The
                                            ' dvMonthNthDayType subtype goes to the exception log
                                            ' instead of into the rule.
                                            Case DvApi32.DvRecurrenceSubType.dvDayOfMonth
                                                recurrence.Interval = ocalendaritem.RecurrencePattern.Interval
                                                Dim MonthDay As New List(Of Integer)
                                                MonthDay.Add(ocalendaritem.RecurrencePattern.DayOfMonth)
                                                recurrence.ByMonthDay = MonthDay
                                            Case DvApi32.DvRecurrenceSubType.dvMonthNthDayType
                                                WriteExceptionLog("Terminwiederholung konnte nicht eignetragen werden")
                                                WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                                                WriteExceptionLog("Termin     : " & (Date.Parse(ocalendaritem.StartTime.ToString)).ToString & " " & event_component.Summary)
                                                WriteExceptionLog("Zieldatentyp: Kalender")

                                        End Select


                                    Case DvApi32.DvRecurrenceType.dvYearlyApptRecType

                                        'jährlich
                                        recurrence.Frequency = iCal.FrequencyType.Yearly
                                        Select Case ocalendaritem.RecurrencePattern.RecurrenceSubType
                                            Case DvApi32.DvRecurrenceSubType.dvDayOfMonth
                                                Dim ByMonth As New List(Of Integer)
                                                ' The month is raised by one before it goes into
                                                ' BYMONTH, so a MonthOfYear of 2 is written as month
                                                ' 3. Yearly rules set no interval.
                                                ByMonth.Add(ocalendaritem.RecurrencePattern.MonthOfYear + 1)
                                                recurrence.ByMonth = ByMonth
                                                Dim ByMonthDay As New List(Of Integer)
                                                ByMonthDay.Add(ocalendaritem.RecurrencePattern.DayOfMonth)
                                                recurrence.ByMonthDay = ByMonthDay
                                            Case DvApi32.DvRecurrenceSubType.dvMonthNthDayType
                                                WriteExceptionLog("Terminwiederholung konnte nicht eignetragen werden")
                                                WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                                                WriteExceptionLog("Termin     : " & (Date.Parse(ocalendaritem.StartTime.ToString)).ToString & " " & event_component.Summary)
                                                WriteExceptionLog("Zieldatentyp: Kalender")

                                        End Select

                                End Select
                                ' An end date is set only when the pattern has one; Date.Parse
                                ' reads EndDate under the current culture.
                                If Not ocalendaritem.RecurrencePattern.NoEndDate Then
                                    recurrence.Until = (Date.Parse(ocalendaritem.RecurrencePattern.EndDate))
                                End If

                                event_component.RecurrenceRules.Add(recurrence)
                            End If
                        Catch ex As Exception
                            WriteExceptionLog("Terminwiederholung konnte nicht eignetragen werden")
                            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
                            WriteExceptionLog("Termin     : " & (Date.Parse(ocalendaritem.StartTime.ToString)).ToString & " " & event_component.Summary)
                            WriteExceptionLog("Zieldatentyp: Kalender")

                        End Try

                        ' Privater Termin
                        If ocalendaritem.Private Then
                            ' Private appointments get the class PRIVATE; others set no class
                            ' here.
                            event_component.Class = "PRIVATE"
                        End If

                        ' serialize calendar to string
                        Dim serializer As New iCal.Serialization.iCalendar.iCalendarSerializer()
                        foMailMessage.XMailer = "GoodByeDavid Migration"
                        ' Calendar parts use Base64 transfer encoding here, unlike the reminder
                        ' message, which requests none.
                        foMailMessage.BodyParts.Add("text/calendar; component=""vevent""; method=""PUBLISH""; charset=""utf-8""").Text = serializer.SerializeToString(Calender)
                        foMailMessage.MailTransferEncodingPlain = MailTransferEncoding.Base64
                        foMailMessage.MailTransferEncodingHtml = MailTransferEncoding.Base64

                        'Anhänge
                        For Each Attachment As DvApi32.Attachment In ocalendaritem.Attachments
                            ' Each attachment is added from its file path (_Path) under its
                            ' display name.
                            foMailMessage.Attachments.Add(Attachment._Path, Attachment.DisplayName)
                        Next


                        ' The saved file takes the item's StatusTime as its creation, access and
                        ' write time, so the target shows the source timestamp.
                        foMailMessage.SaveMessage(Destination)
                        IO.File.SetCreationTime(Destination, ocalendaritem.StatusTime)
                        IO.File.SetLastAccessTime(Destination, ocalendaritem.StatusTime)
                        IO.File.SetLastWriteTime(Destination, ocalendaritem.StatusTime)
                        KerioObjectNummer = KerioObjectNummer + 1

                    Catch ex As Exception
                        Throw
                    End Try
                Case Else

            End Select
        Catch ex As Exception
            WriteProcessLog("Fehler beim übertragen 1 Objektes")
            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
            WriteExceptionLog("Zieldatentyp: Kalender")
            Try
                WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
            Catch ex1 As Exception
                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
            End Try

            WriteExceptionLog(ex.Message)
            WriteExceptionLog("")
        End Try


    End Function


    ''' <summary>
    ''' Turns a seven-bit weekday mask into iCal weekdays by testing and subtracting powers of two
    ''' from the highest down: 64 Saturday, 32 Friday, 16 Thursday, 8 Wednesday, 4 Tuesday, 2
    ''' Monday, 1 Sunday. Example: 42 = 32 + 8 + 2 gives Friday, Wednesday, Monday in that order,
    ''' and 0 gives an empty list.
    ''' </summary>
    Function DecodeDays(bitmask As Integer) As List(Of iCal.IWeekDay)
        Dim Weekdays As New List(Of iCal.IWeekDay)
        If bitmask >= 64 Then ' 1000000
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Saturday))
            bitmask -= 64
        End If
        If bitmask >= 32 Then ' 0100000
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Friday))
            bitmask -= 32
        End If
        If bitmask >= 16 Then ' 0010000
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Thursday))
            bitmask -= 16
        End If
        If bitmask >= 8 Then ' 0001000
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Wednesday))
            bitmask -= 8
        End If
        If bitmask >= 4 Then ' 0000100
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Tuesday))
            bitmask -= 4
        End If
        If bitmask >= 2 Then ' 0000010
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Monday))
            bitmask -= 2
        End If
        If bitmask >= 1 Then ' 0000001
            Weekdays.Add(New iCal.WeekDay(DayOfWeek.Sunday))
            bitmask -= 1
        End If
        Return Weekdays
    End Function

    ''' <summary>
    ''' Converts an item of the newsgroup-post type into a message with one VTODO body part carrying
    ''' start, completion, text, priority, status, percentage, reminder and attachments. Other types
    ''' are ignored, and any failure discards the item and is logged.
    ''' </summary>
    Private Function MigrateTaskObject(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String) As Boolean

        MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"

        'ObjekttypItem initialisieren
        Try

            Select Case Messageitem.Type

                Case DvApi32.DvItemTypes.dvItemTypeNewsgroupPost

                    otaskitem = Messageitem
                    Dim Destination As String = ""
                    Destination = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"

                    Dim foMailMessage As New MailBee.Mime.MailMessage
                    foMailMessage.Subject = otaskitem.Subject

                    Dim Calender As New iCal.iCalendar
                    Dim task As iCal.Todo = Calender.Create(Of iCal.Todo)()

                    ' Start and creation date both come from StartTime, parsed under the current
                    ' culture, so an unparsable start discards the task.
                    task.Start = New iCal.iCalDateTime(Date.Parse(otaskitem.StartTime.ToString))
                    ' An open task without DateCompleted gets no completion date. A text that cannot
                    ' be parsed logs the whole task as failed, and it is not written.
                    If otaskitem.DateCompleted.ToString <> "" Then task.Completed = New iCal.iCalDateTime(Date.Parse(otaskitem.DateCompleted.ToString))

                    task.Created = New iCal.iCalDateTime(Date.Parse(otaskitem.StartTime.ToString))
                    ' Aufgabenbetreff
                    task.Summary = otaskitem.Subject
                    ' Aufgabenbeschreibung
                    task.Description = otaskitem.BodyText.PlainText
                    ' Priorität
                    task.Priority = otaskitem.Options.Priority

                    ' Status is matched on the text of TaskStatus: 1 in process, 2 completed, 3
                    ' needs action, 4 cancelled. Any other value leaves the status the library
                    ' assigns by default.
                    Select Case otaskitem.TaskStatus.ToString
                        Case "1"
                            task.Status = iCal.TodoStatus.InProcess
                        Case "2"
                            task.Status = iCal.TodoStatus.Completed
                        Case "3"
                            task.Status = iCal.TodoStatus.NeedsAction
                        Case "4"
                            task.Status = iCal.TodoStatus.Cancelled
                    End Select
                    ' A percentage that the property or the library rejects is skipped without
                    ' failing the task.
                    Try
                        task.PercentComplete = otaskitem.Percentage
                    Catch ex As Exception

                    End Try

                    ' Erinnerung
                    If otaskitem.Reminder >= 0 Then
                        ' Same rule as for appointments: a negative Reminder means no alarm,
                        ' otherwise the minutes are the offset before the start.
                        Dim alarm As New iCal.Alarm()
                        alarm.Duration = New TimeSpan(0, otaskitem.Reminder, 0)
                        alarm.Trigger = New iCal.Trigger(New TimeSpan(0, -otaskitem.Reminder, 0))
                        alarm.Action = iCal.AlarmAction.Display
                        alarm.Description = "Reminder"
                        task.Alarms.Add(alarm)
                    End If


                    ' serialize task to string
                    Dim serializer As New iCal.Serialization.iCalendar.iCalendarSerializer()
                    foMailMessage.XMailer = "GoodByeDavid Migration"
                    foMailMessage.BodyParts.Add("text/calendar; component=""vtodo""; method=""PUBLISH""; charset=""utf-8""").Text = serializer.SerializeToString(Calender)
                    foMailMessage.MailTransferEncodingPlain = MailTransferEncoding.Base64
                    foMailMessage.MailTransferEncodingHtml = MailTransferEncoding.Base64

                    'Anhänge
                    For Each Attachment As DvApi32.Attachment In otaskitem.Attachments
                        foMailMessage.Attachments.Add(Attachment._Path, Attachment.DisplayName)
                    Next


                    ' As for appointments, the saved file takes StatusTime as all three file
                    ' times, and the counter moves only after that.
                    foMailMessage.SaveMessage(Destination)
                    IO.File.SetCreationTime(Destination, otaskitem.StatusTime)
                    IO.File.SetLastAccessTime(Destination, otaskitem.StatusTime)
                    IO.File.SetLastWriteTime(Destination, otaskitem.StatusTime)
                    KerioObjectNummer = KerioObjectNummer + 1



                Case Else

            End Select
        Catch ex As Exception
            WriteProcessLog("Fehler beim übertragen 1 Objektes")
            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
            WriteExceptionLog("Zieldatentyp: Task")
            Try
                WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
            Catch ex1 As Exception
                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
            End Try

            WriteExceptionLog(ex.Message)
            WriteExceptionLog("")
        End Try


    End Function

    ''' <summary>
    ''' Writes one contact as a message whose only body part is a vCard. The API's MajorVersion
    ''' chooses the field set. Below 10, named properties give five phone entries, one mail address
    ''' and one work address. From 10 on, GetField supplies thirteen phones, four mail addresses,
    ''' department, office and three postal addresses.
    ''' </summary>
    Private Function MigrateAdressObject(ByVal Messageitem As DvApi32.Address, ByVal KerioDestinationFolder As String) As Boolean
        MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"

        'ObjekttypItem initialisieren
        Try

            ' Contact data is read through the entry's AddressItem, which the error handler below
            ' also uses for the subject.
            oadressitem = Messageitem.AddressItem
            'Speicherort vorbereiten
            Dim Destination As String = ""

            Destination = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"

            Dim foMailMessage As New MailBee.Mime.MailMessage
            foMailMessage.Subject = oadressitem.DisplayName

            'Erstellen der VCARDprozedur
            If oApp.MajorVersion < 10 Then
                WriteProcessLog("David < V10 gefunden")
                Dim vCard As New vCards.vCard

                ' A missing or unparsable birthday is dropped without a log line, and the rest of
                ' the card is still written.
                Try
                    vCard.BirthDate = Date.Parse(oadressitem.Birthday)
                Catch

                End Try

                vCard.DisplayName = oadressitem.DisplayName
                vCard.GivenName = oadressitem.FirstName
                vCard.FamilyName = oadressitem.LastName
                vCard.Title = oadressitem.Title

                vCard.Notes.Add(New vCards.vCardNote(oadressitem.Notes))

                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.PhoneMobile, vCards.vCardPhoneTypes.Cellular))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.FaxNumber, vCards.vCardPhoneTypes.Fax))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.PhonePrivate, vCards.vCardPhoneTypes.Home))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.PhoneOffice, vCards.vCardPhoneTypes.Preferred))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.PhoneOffice, vCards.vCardPhoneTypes.[Default]))

                vCard.EmailAddresses.Add(New vCards.vCardEmailAddress(oadressitem.EMail, vCards.vCardEmailAddressType.Internet))

                vCard.Websites.Add(New vCards.vCardWebsite(oadressitem.WebSite, vCards.vCardWebsiteTypes.[Default]))

                vCard.Organization = oadressitem.Company

                ' Only a work delivery address is filled in this branch.
                Dim delAddress As New vCards.vCardDeliveryAddress()
                delAddress.AddressType = vCards.vCardDeliveryAddressTypes.Work
                delAddress.Street = oadressitem.Street
                delAddress.PostalCode = oadressitem.ZipCode
                delAddress.City = oadressitem.City
                delAddress.Country = oadressitem.Country
                delAddress.Region = oadressitem.State
                vCard.DeliveryAddresses.Add(delAddress)
                ' A picture that cannot be read is dropped without failing the contact.
                Try
                    vCard.Photos.Add(New vCards.vCardPhoto(oadressitem.Picture.ToString))
                Catch ex As Exception

                End Try

                ' Version 2.1
                Dim foStandardwriter As New vCards.vCardStandardWriter
                Dim foString As New IO.StringWriter
                ' The card is serialized into a string and stored as a text/vcard body part; the
                ' message carries no file attachment.
                foStandardwriter.Write(vCard, foString, "")

                foMailMessage.XMailer = "GoodByeDavid Migration"
                foMailMessage.BodyParts.Add("text/vcard; charset=""utf-8""").Text = foString.ToString
                foMailMessage.MailTransferEncodingPlain = MailTransferEncoding.Base64
                foMailMessage.MailTransferEncodingHtml = MailTransferEncoding.Base64
                foMailMessage.SaveMessage(Destination)
                ' File times come from the contact's StatusTime, and the counter rises only after
                ' they are set.
                IO.File.SetCreationTime(Destination, oadressitem.StatusTime)
                IO.File.SetLastAccessTime(Destination, oadressitem.StatusTime)
                IO.File.SetLastWriteTime(Destination, oadressitem.StatusTime)
                KerioObjectNummer = KerioObjectNummer + 1

            Else

                Dim vCard As New vCards.vCard

                Try
                    vCard.BirthDate = Date.Parse(oadressitem.Birthday)
                Catch

                End Try

                vCard.DisplayName = oadressitem.DisplayName
                vCard.GivenName = oadressitem.FirstName
                vCard.FamilyName = oadressitem.LastName
                vCard.Title = oadressitem.Title

                vCard.Notes.Add(New vCards.vCardNote(oadressitem.Notes))

                ' Fields are read by name through GetField, which covers fields the older property
                ' set lacks. Each phone is added to the list whether or not its field has a value.
                vCard.Department = oadressitem.GetField("Department")
                vCard.Office = oadressitem.GetField("Office")

                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneCar"), vCards.vCardPhoneTypes.Car))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneMobile"), vCards.vCardPhoneTypes.Cellular))
                ' Phone types are flags combined with Or, so the company phone is marked both work
                ' and voice.
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneCompany"), vCards.vCardPhoneTypes.Work Or vCards.vCardPhoneTypes.Voice))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("AltFaxNumber"), vCards.vCardPhoneTypes.Fax))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhonePrivate"), vCards.vCardPhoneTypes.Home))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhonePrivate2"), vCards.vCardPhoneTypes.Home Or vCards.vCardPhoneTypes.Voice))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneISDN"), vCards.vCardPhoneTypes.ISDN))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhonePager"), vCards.vCardPhoneTypes.Pager))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhonePrimary"), vCards.vCardPhoneTypes.Preferred))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneOther"), vCards.vCardPhoneTypes.Voice))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneOffice"), vCards.vCardPhoneTypes.Work))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("FaxNumber"), vCards.vCardPhoneTypes.Work Or vCards.vCardPhoneTypes.Fax))
                vCard.Phones.Add(New vCards.vCardPhone(oadressitem.GetField("PhoneOffice2"), vCards.vCardPhoneTypes.Work Or vCards.vCardPhoneTypes.Voice))

                vCard.EmailAddresses.Add(New vCards.vCardEmailAddress(oadressitem.GetField("EMail"), vCards.vCardEmailAddressType.Internet))
                vCard.EmailAddresses.Add(New vCards.vCardEmailAddress(oadressitem.GetField("AltEMail"), vCards.vCardEmailAddressType.Internet))
                vCard.EmailAddresses.Add(New vCards.vCardEmailAddress(oadressitem.GetField("EMail3"), vCards.vCardEmailAddressType.Internet))
                vCard.EmailAddresses.Add(New vCards.vCardEmailAddress(oadressitem.GetField("IMA-Aol"), vCards.vCardEmailAddressType.AOL))

                vCard.Websites.Add(New vCards.vCardWebsite(oadressitem.WebSite, vCards.vCardWebsiteTypes.[Default]))

                vCard.Organization = oadressitem.Company

                Dim delAddress As New vCards.vCardDeliveryAddress()
                delAddress.AddressType = vCards.vCardDeliveryAddressTypes.Work
                delAddress.Street = oadressitem.GetField("Street")
                delAddress.PostalCode = oadressitem.GetField("ZipCode")
                delAddress.City = oadressitem.GetField("City")
                delAddress.Country = oadressitem.GetField("Country")
                delAddress.Region = oadressitem.GetField("State")

                vCard.DeliveryAddresses.Add(delAddress)
                ' The home and second home addresses come from the Home and Home2 field groups;
                ' the second is typed Domestic.
                Dim delAddress2 As New vCards.vCardDeliveryAddress()
                delAddress2.AddressType = vCards.vCardDeliveryAddressTypes.Home
                delAddress2.Street = oadressitem.GetField("HomeStreet")
                delAddress2.PostalCode = oadressitem.GetField("HomeZip")
                delAddress2.City = oadressitem.GetField("HomeCity")
                delAddress2.Country = oadressitem.GetField("HomeCountry")
                delAddress2.Region = oadressitem.GetField("HomeState")

                vCard.DeliveryAddresses.Add(delAddress2)
                Dim delAddress3 As New vCards.vCardDeliveryAddress()
                delAddress3.AddressType = vCards.vCardDeliveryAddressTypes.Domestic
                delAddress3.Street = oadressitem.GetField("Home2Street")
                delAddress3.PostalCode = oadressitem.GetField("Home2Zip")
                delAddress3.City = oadressitem.GetField("Home2City")
                delAddress3.Country = oadressitem.GetField("Home2Country")
                delAddress3.Region = oadressitem.GetField("Home2State")

                vCard.DeliveryAddresses.Add(delAddress3)

                Try
                    vCard.Photos.Add(New vCards.vCardPhoto(oadressitem.Picture.ToString))
                Catch ex As Exception

                End Try


                ' Version 2.1
                Dim foStandardwriter As New vCards.vCardStandardWriter
                Dim foString As New IO.StringWriter
                foStandardwriter.Write(vCard, foString, "")

                foMailMessage.XMailer = "GoodByeDavid Migration"
                foMailMessage.BodyParts.Add("text/vcard; charset=""utf-8""").Text = foString.ToString
                foMailMessage.MailTransferEncodingPlain = MailTransferEncoding.Base64
                foMailMessage.MailTransferEncodingHtml = MailTransferEncoding.Base64
                foMailMessage.SaveMessage(Destination)
                IO.File.SetCreationTime(Destination, oadressitem.StatusTime)
                IO.File.SetLastAccessTime(Destination, oadressitem.StatusTime)
                IO.File.SetLastWriteTime(Destination, oadressitem.StatusTime)
                KerioObjectNummer = KerioObjectNummer + 1

            End If

        Catch ex As Exception
            WriteProcessLog("Fehler beim übertragen 1 Objektes")
            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
            WriteExceptionLog("Zieldatentyp: Adresse")
            Try
                WriteExceptionLog("Betreff     : " & oadressitem.Subject.ToString)
            Catch ex1 As Exception
                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
            End Try

            WriteExceptionLog(ex.Message)
            WriteExceptionLog("")
        End Try


    End Function

    ''' <summary>
    ''' Converts a fax into a message from a fixed server sender, with the image attached twice: as
    ''' a PDF made from a spool copy of the TIFF and as that TIFF copy itself.
    ''' </summary>
    Private Function MigrateFaxObject(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String) As Boolean
        MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"

        'ObjekttypItem initialisieren
        Try

            Select Case Messageitem.Type

                Case DvApi32.DvItemTypes.dvItemTypeFax
                    ofaxitem = Messageitem

                    'Speicherort vorbereiten
                    Dim Destination As String = ""
                    ' Both spool files get fresh GUID names. The image is copied first, with
                    ' overwrite allowed, so the conversion works on the copy and never on the
                    ' archive's own file.
                    Dim Quellenname As String = Guid.NewGuid.ToString & ".tif"
                    Dim Attachement As String = Guid.NewGuid.ToString & ".pdf"

                    Destination = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"
                    Attachement = temppath & Attachement
                    Quellenname = temppath & Quellenname
                    IO.File.Copy(ofaxitem.Image.ToString, Quellenname, True)
                    ' The PDF is created at its spool path and written by Save after TiffToPDF has
                    ' filled it.
                    Dim PDFLib As New PDFTech.PDFDocument(Attachement)


                    PDFTech.PDFDocument.License = "YOUR-PDFTECH-LICENSE-KEY"

                    PDFLib.TiffToPDF(Quellenname, True)
                    PDFLib.Save()

                    Dim foMailMessage As New MailBee.Mime.MailMessage
                    Dim Body As String = ""
                    ' The recipient is the item's To text or, when that is empty, its RoutingID
                    ' field.
                    If ofaxitem.To.ToString <> "" Then
                        foMailMessage.To.AddFromString(ofaxitem.To.ToString)
                    Else
                        foMailMessage.To.AddFromString(ofaxitem.Fields.Item("RoutingID").Value)
                    End If
                    foMailMessage.Subject = "Telefax: " & ofaxitem.Subject

                    ' The sender address is fixed, and its display name is the SRFrom field.
                    foMailMessage.From.Email = "DavidFaxserver@localsystem.tmp"
                    foMailMessage.From.DisplayName = ofaxitem.Fields.Item("SRFrom").Value
                    Body += "-----------------------------------------------------" & vbCrLf
                    Body += "Faxnachricht" & vbCrLf
                    Body += "-----------------------------------------------------" & vbCrLf & vbCrLf
                    Body += "Absender : " & ofaxitem.Fields.Item("SRFrom").Value & vbCrLf
                    Try
                        ' The recipient line with RoutingID is added only when To is non-empty;
                        ' field reads may fail, so this step is wrapped.
                        If ofaxitem.To.ToString <> "" Then
                            Body += "Empfänger: " & ofaxitem.Fields.Item("RoutingID").Value & vbCrLf
                        End If
                    Catch ex As Exception

                    End Try

                    Body += "Datum   : " & ofaxitem.Fields.Item("StatusTime").Value & vbCrLf

                    foMailMessage.BodyPlainText = Body


                    foMailMessage.Attachments.Add(Attachement, "Telefaxnachricht.pdf")
                    foMailMessage.Attachments.Add(Quellenname, "Telefaxnachricht.tif")
                    ' The message date comes from the StatusTime field, all headers are encoded as
                    ' Base64 in the system's default encoding, and a new Message-ID is generated
                    ' before saving.
                    foMailMessage.Date = ofaxitem.Fields.Item("StatusTime").Value
                    foMailMessage.EncodeAllHeaders(System.Text.Encoding.Default, HeaderEncodingOptions.Base64)
                    foMailMessage.SetUniqueMessageID("")
                    foMailMessage.SaveMessage(Destination)
                    ' Both spool files are deleted after the save, and the saved file's times are
                    ' set from the message date; the counter moves last.
                    IO.File.Delete(Quellenname)
                    IO.File.Delete(Attachement)
                    IO.File.SetCreationTime(Destination, foMailMessage.Date)
                    IO.File.SetLastAccessTime(Destination, foMailMessage.Date)
                    IO.File.SetLastWriteTime(Destination, foMailMessage.Date)
                    foMailMessage.Dispose()
                    KerioObjectNummer = KerioObjectNummer + 1


                Case Else

            End Select
        Catch ex As Exception
            WriteProcessLog("Fehler beim übertragen 1 Objektes")
            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
            WriteExceptionLog("Zieldatentyp: Telefax")
            Try
                WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
            Catch ex1 As Exception
                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
            End Try

            WriteExceptionLog(ex.Message)
            WriteExceptionLog("")
        End Try


    End Function


    ''' <summary>
    ''' Converts a voice message into a message from a fixed server sender, with a spool copy of its
    ''' audio attached as Sprachnachricht.wav.
    ''' </summary>
    Private Function MigrateVoiceObject(ByVal Messageitem As DvApi32.MessageItem, ByVal KerioDestinationFolder As String) As Boolean
        MailBee.Global.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"
        'ObjekttypItem initialisieren
        Try

            Select Case Messageitem.Type

                Case DvApi32.DvItemTypes.dvItemTypeVoice
                    ovoiceitem = Messageitem

                    'Speicherort vorbereiten
                    Dim Destination As String = ""
                    Dim Quellenname As String = ""

                    Destination = KerioDestinationFolder & "\#msgs\" & KerioObjectNummer.ToString("00000000") & ".eml"
                    ' The audio is copied to a GUID-named .wav in the spool directory, so the
                    ' attachment is a separate file that can be deleted after saving.
                    Quellenname = temppath & Guid.NewGuid.ToString & ".wav"

                    IO.File.Copy(ovoiceitem.Content.ToString, Quellenname, True)

                    Dim foMailMessage As New MailBee.Mime.MailMessage
                    Dim Body As String = ""
                    ' Without a To text the message gets no recipient, and the body leaves out the
                    ' recipient line.
                    If ovoiceitem.To.ToString <> "" Then
                        foMailMessage.To.AddFromString(ovoiceitem.To.ToString)
                    End If
                    foMailMessage.Subject = "Sprachnachricht: " & ovoiceitem.Subject

                    foMailMessage.From.Email = "DavidVoiceServer@localsystem.tmp"
                    foMailMessage.From.DisplayName = ovoiceitem.Fields.Item("SRFrom").Value
                    Body += "-----------------------------------------------------" & vbCrLf
                    Body += "Sprachnachricht" & vbCrLf
                    Body += "-----------------------------------------------------" & vbCrLf & vbCrLf
                    Body += "Absender : " & ovoiceitem.Fields.Item("SRFrom").Value & vbCrLf
                    If ovoiceitem.To.ToString <> "" Then
                        Body += "Empfänger: " & ovoiceitem.To.ToString & vbCrLf
                    End If
                    ' The date line has no trailing line break, so it closes the body.
                    Body += "Datum    :" & ovoiceitem.Fields.Item("StatusTime").Value

                    foMailMessage.BodyPlainText = Body

                    foMailMessage.Attachments.Add(Quellenname, "Sprachnachricht.wav")
                    ' As in MigrateFaxObject, the date, the header encoding and a new Message-ID
                    ' are set before saving.
                    foMailMessage.Date = ovoiceitem.Fields.Item("StatusTime").Value
                    foMailMessage.EncodeAllHeaders(System.Text.Encoding.Default, HeaderEncodingOptions.Base64)
                    foMailMessage.SetUniqueMessageID("")
                    foMailMessage.SaveMessage(Destination)

                    ' Only the spool copy is deleted; the source audio stays where it is.
                    IO.File.Delete(Quellenname)
                    IO.File.SetCreationTime(Destination, foMailMessage.Date)
                    IO.File.SetLastAccessTime(Destination, foMailMessage.Date)
                    IO.File.SetLastWriteTime(Destination, foMailMessage.Date)
                    foMailMessage.Dispose()
                    KerioObjectNummer = KerioObjectNummer + 1

                Case Else

            End Select
        Catch ex As Exception
            WriteProcessLog("Fehler beim übertragen 1 Objektes")
            WriteExceptionLog("Ordner      : " & oArchive.FullPath)
            WriteExceptionLog("Zieldatentyp: Voice")
            Try
                WriteExceptionLog("Betreff     : " & Messageitem.Subject.ToString)
            Catch ex1 As Exception
                WriteExceptionLog("Betreff     : konnte nicht ermittelt werden")
            End Try

            WriteExceptionLog(ex.Message)
            WriteExceptionLog("")
        End Try


    End Function

    ''' <summary>
    ''' Prepares a full target folder: the folder itself with #msgs and #assoc, a status.fld written
    ''' once for the target kind, and the counter set past the highest number already in #msgs. The
    ''' folder is then registered for the index marker. Any exception is logged and returns False,
    ''' which makes Migrate stop.
    ''' </summary>
    Private Function InitializeKerioFolder(ByVal Folder As String, ByVal datentyp As Engine.Datentyp) As Boolean
        Try
            WriteProcessLog("Prüfen bzw. erstellen des Kerio Zielordners ...")
            ' Both branches end with #msgs and #assoc present, and an existing folder keeps its
            ' contents.
            Select Case IO.Directory.Exists(Folder)
                Case True
                    WriteProcessLog("Zielordner '" & Folder & "' bereits vorhanden")
                    If Not IO.Directory.Exists(Folder & "\#msgs") Then
                        IO.Directory.CreateDirectory(Folder & "\#msgs")
                    End If
                    If Not IO.Directory.Exists(Folder & "\#assoc") Then
                        IO.Directory.CreateDirectory(Folder & "\#assoc")
                    End If

                Case False
                    WriteProcessLog("Zielordner '" & Folder & "' wird erstellt")
                    IO.Directory.CreateDirectory(Folder)
                    If Not IO.Directory.Exists(Folder & "\#msgs") Then
                        IO.Directory.CreateDirectory(Folder & "\#msgs")
                    End If
                    If Not IO.Directory.Exists(Folder & "\#assoc") Then
                        IO.Directory.CreateDirectory(Folder & "\#assoc")
                    End If
            End Select

            ' An existing status.fld is never rewritten, so a folder migrated twice keeps its
            ' first GUID and time stamp line.
            If IO.File.Exists(Folder & "\status.fld") = False Then

                WriteProcessLog("'Status.fld' wird erstellt für Datentyp: " & datentyp.ToString)
                Dim foStream As IO.StreamWriter = New IO.StreamWriter(Folder & "\status.fld")

                ' The line sequence is the same for every kind except the first line and the type
                ' line, and each file gets a fresh GUID and a TimeStamp line. Note and Task write
                ' identical files. Folders resolved from fax and voice archives get the Mail form,
                ' while a Reminder or Auto target leaves the file empty.
                Select Case datentyp
                    Case Engine.Datentyp.Mail
                        foStream.WriteLine("T0")
                        foStream.WriteLine(Guid.NewGuid().ToString)
                        foStream.WriteLine(TimeStamp())
                        foStream.WriteLine("U00000001")
                        foStream.WriteLine("C00000001")
                        foStream.WriteLine("M0")
                        foStream.WriteLine("P0")
                        foStream.WriteLine("I0")
                        foStream.WriteLine("J0")
                        foStream.WriteLine("D0")
                        foStream.WriteLine("R0")
                        foStream.WriteLine("N0")
                        foStream.WriteLine("E0")
                        foStream.WriteLine("S0")
                        foStream.WriteLine("Z00000000")
                        foStream.WriteLine("L00000001")
                        foStream.WriteLine("K00000001")
                        foStream.WriteLine("WIPF.Note")
                        foStream.WriteLine("Y")

                    Case Engine.Datentyp.Adress

                        foStream.WriteLine("T1")
                        foStream.WriteLine(Guid.NewGuid().ToString)
                        foStream.WriteLine(TimeStamp())
                        foStream.WriteLine("U00000001")
                        foStream.WriteLine("C00000001")
                        foStream.WriteLine("M0")
                        foStream.WriteLine("P0")
                        foStream.WriteLine("I0")
                        foStream.WriteLine("J0")
                        foStream.WriteLine("D0")
                        foStream.WriteLine("R0")
                        foStream.WriteLine("N0")
                        foStream.WriteLine("E0")
                        foStream.WriteLine("S0")
                        foStream.WriteLine("Z00000000")
                        foStream.WriteLine("L00000001")
                        foStream.WriteLine("K00000001")
                        foStream.WriteLine("WIPF.Contact")
                        foStream.WriteLine("Y")

                    Case Engine.Datentyp.Task
                        foStream.WriteLine("T3")
                        foStream.WriteLine(Guid.NewGuid().ToString)
                        foStream.WriteLine(TimeStamp())
                        foStream.WriteLine("U00000001")
                        foStream.WriteLine("C00000001")
                        foStream.WriteLine("M0")
                        foStream.WriteLine("P0")
                        foStream.WriteLine("I0")
                        foStream.WriteLine("J0")
                        foStream.WriteLine("D0")
                        foStream.WriteLine("R0")
                        foStream.WriteLine("N0")
                        foStream.WriteLine("E0")
                        foStream.WriteLine("S0")
                        foStream.WriteLine("Z00000000")
                        foStream.WriteLine("L00000001")
                        foStream.WriteLine("K00000001")
                        foStream.WriteLine("WIPF.Task")
                        foStream.WriteLine("Y")

                    Case Engine.Datentyp.Calendar
                        foStream.WriteLine("T2")
                        foStream.WriteLine(Guid.NewGuid().ToString)
                        foStream.WriteLine(TimeStamp())
                        foStream.WriteLine("U00000001")
                        foStream.WriteLine("C00000001")
                        foStream.WriteLine("M0")
                        foStream.WriteLine("P0")
                        foStream.WriteLine("I0")
                        foStream.WriteLine("J0")
                        foStream.WriteLine("D0")
                        foStream.WriteLine("R0")
                        foStream.WriteLine("N0")
                        foStream.WriteLine("E0")
                        foStream.WriteLine("S0")
                        foStream.WriteLine("Z00000000")
                        foStream.WriteLine("L00000001")
                        foStream.WriteLine("K00000001")
                        foStream.WriteLine("WIPF.Appointment")
                        foStream.WriteLine("Y")

                    Case Engine.Datentyp.Note
                        foStream.WriteLine("T3")
                        foStream.WriteLine(Guid.NewGuid().ToString)
                        foStream.WriteLine(TimeStamp())
                        foStream.WriteLine("U00000001")
                        foStream.WriteLine("C00000001")
                        foStream.WriteLine("M0")
                        foStream.WriteLine("P0")
                        foStream.WriteLine("I0")
                        foStream.WriteLine("J0")
                        foStream.WriteLine("D0")
                        foStream.WriteLine("R0")
                        foStream.WriteLine("N0")
                        foStream.WriteLine("E0")
                        foStream.WriteLine("S0")
                        foStream.WriteLine("Z00000000")
                        foStream.WriteLine("L00000001")
                        foStream.WriteLine("K00000001")
                        foStream.WriteLine("WIPF.Task")
                        foStream.WriteLine("Y")

                End Select

                foStream.Close()
            End If

            ' The counter is rebuilt from file names. The first eight characters of each name in
            ' #msgs are read with Val, the maximum is kept and one is added. Example: 00000007.eml
            ' and 00000012.eml give 13, and an empty #msgs gives 1. A name starting with
            ' non-digits counts as 0, and a name shorter than eight characters throws, so the
            ' setup fails.
            Dim foDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(Folder & "\#msgs")
            Dim lastno As Integer = 0

            KerioObjectNummer = 0
            For Each foFile As IO.FileInfo In foDirectory.GetFiles
                lastno = Val(foFile.Name.Substring(0, 8))
                If lastno > KerioObjectNummer Then KerioObjectNummer = lastno
            Next
            KerioObjectNummer = KerioObjectNummer + 1
            WriteProcessLog("Nächste Kerio ID im Ordner: " & KerioObjectNummer.ToString)

            KerioDestinationFolders.Add(Folder)

            Return True
        Catch ex As Exception
            ' The cause goes to the .err file, and Migrate ends with False because of the return
            ' value below.
            WriteProcessLog("Fehler beim erstellen des Zielordners")
            WriteErrorLog("Fehler beim erstellen des Zielordners :" & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lighter setup for runs without control files: only the folder and #msgs are ensured, and the
    ''' folder is registered. KerioObjectNummer is not reset here, so numbering continues from the
    ''' previous folder, or starts at 1 on a fresh instance.
    ''' </summary>
    Private Function InitializeDataFolder(ByVal Folder As String, ByVal datentyp As Engine.Datentyp) As Boolean
        Try
            WriteProcessLog("Prüfen bzw. erstellen des  Zielordners ...")
            Select Case IO.Directory.Exists(Folder)
                Case True
                    WriteProcessLog("Zielordner '" & Folder & "' bereits vorhanden")
                    If Not IO.Directory.Exists(Folder & "\#msgs") Then
                        IO.Directory.CreateDirectory(Folder & "\#msgs")
                    End If

                Case False
                    WriteProcessLog("Zielordner '" & Folder & "' wird erstellt")
                    IO.Directory.CreateDirectory(Folder)
                    If Not IO.Directory.Exists(Folder & "\#msgs") Then
                        IO.Directory.CreateDirectory(Folder & "\#msgs")
                    End If
            End Select

            KerioDestinationFolders.Add(Folder)

            Return True
        Catch ex As Exception
            WriteProcessLog("Fehler beim erstellen des Zielordners")
            WriteErrorLog("Fehler beim erstellen des Zielordners :" & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the time stamp line for status.fld: V followed by the seconds since 1 January 1970 in
    ''' uppercase hexadecimal. Example: a local time of 00:01:40 on that day, outside daylight
    ''' saving, gives 100 seconds and V64.
    ''' </summary>
    Private Function TimeStamp() As String
        Dim time As String = "V"
        ' The clock value is formatted as text and converted back to Date, which drops the
        ' fraction of a second.
        Dim foDate As Date = My.Computer.Clock.LocalTime.ToString

        ' During daylight saving the time is set back by one hour, so summer and winter local
        ' times are counted on the same offset.
        If foDate.IsDaylightSavingTime Then
            foDate = DateAdd(DateInterval.Hour, -1, foDate)
        End If


        ' DateDiff counts whole seconds, and ToString("X") formats the count without leading
        ' zeros.
        time &= DateDiff(DateInterval.Second, #1/1/1970#, foDate).ToString("X")
        Return time
    End Function
    ''' <summary>
    ''' Lists a directory and every directory below it; no files are returned.
    ''' </summary>
    Public Class FileHelper
        ''' <summary>
        ''' Uses an explicit stack instead of recursion, so depth is not bound by the call stack.
        ''' The start directory comes first. Children are pushed in the order returned and popped in
        ''' reverse, so the result follows a depth-first order.
        ''' </summary>
        Public Shared Function GetFilesRecursive(ByVal initial As String) As List(Of String)
            ' This list stores the results.
            Dim result As New List(Of String)


            ' This stack stores the directories to process.
            Dim stack As New Stack(Of String)

            ' Add the initial directory
            stack.Push(initial)

            ' Continue processing for each stacked directory
            Do While (stack.Count > 0)
                ' Get top directory string
                Dim dir As String = stack.Pop
                ' A directory is added before its children are listed, so one that cannot be read
                ' still appears in the result. Its subtree is then missing, and a message box
                ' shows the error.
                Try
                    ' Add the directory
                    result.Add(dir)
                    ' Loop through all subdirectories and add them to the stack.
                    Dim directoryName As String
                    For Each directoryName In System.IO.Directory.GetDirectories(dir)
                        stack.Push(directoryName)
                    Next

                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Loop
            Return result
        End Function
    End Class
End Class
