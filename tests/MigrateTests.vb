Imports Migrate

''' <summary>
''' Runs Engine.Migrate as the example does, on archives written into a temporary folder, and reads
''' the destination folders and the logs. The tests of this one class run one after another, as
''' they share the program folder and the environment.
''' </summary>
Public Class MigrateTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID folder under the temp path gives each test its own Root, since xUnit builds a
    ''' fresh instance of the class for every test; Dispose removes it again.
    ''' </summary>
    Private ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "migrate-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The Engine is expected to create this folder itself: the missing-source test checks that it
    ''' does not exist after a failed run.
    ''' </summary>
    Private ReadOnly Destination As String = IO.Path.Combine(Root, "Kerio", "Mail")
    ''' <summary>
    ''' The log path has no extension; Engine's logs are read back by appending .log, .logma or .err
    ''' to it.
    ''' </summary>
    Private ReadOnly LogFile As String = IO.Path.Combine(Root, "migrate")

    Public Sub New()
        IO.Directory.CreateDirectory(Root)
    End Sub

    ''' <summary>
    ''' Writes an archive folder below Root: each item as NN.eml, and archive.txt for a display type.
    ''' </summary>
    Private Function Archive(ByVal Folder As String, ByVal DisplayType As String, ByVal ParamArray Items As String()) As String
        ' A Folder such as "Postfach/Termine" nests below an earlier archive, so subfolder tests
        ' call this once for the parent and once per child.
        Dim Path As String = IO.Path.Combine(Root, "David", Folder)
        IO.Directory.CreateDirectory(Path)
        ' An empty DisplayType writes no archive.txt, which leaves the folder without a display
        ' type for Auto to follow.
        If DisplayType <> "" Then IO.File.WriteAllText(IO.Path.Combine(Path, "archive.txt"), "DisplayType: " & DisplayType)
        For Index As Integer = 0 To Items.Length - 1
            ' Items are numbered from 01, so the first item becomes 01.eml and the order of the
            ' arguments is the order of the files.
            IO.File.WriteAllText(IO.Path.Combine(Path, (Index + 1).ToString("00") & ".eml"), Items(Index))
        Next
        Return Path
    End Function

    ''' <summary>
    ''' Copies the sample archive's fax.tif and voice.wav into an archive folder.
    ''' </summary>
    Private Function WithSampleFiles(ByVal Folder As String) As String
        For Each Name As String In {"fax.tif", "voice.wav"}
            ' The four ".." steps climb from the test binaries to the folder that holds stubs, so
            ' this only works while the build output sits at that depth.
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "sample", "mail", Name), IO.Path.Combine(Folder, Name))
        Next
        Return Folder
    End Function

    Private Function Run(ByVal Source As String, ByVal Datentyp As Engine.Datentyp, Optional ByVal IncludeSubfolders As Boolean = False, Optional ByVal DemoMode As Boolean = False, Optional ByVal NoKerioFiles As Boolean = False) As Boolean
        ' A new Engine per call keeps each run's state apart; all runs of one test write into the
        ' same Destination and LogFile.
        Return New Engine().Migrate(Source, Destination, Datentyp, IncludeSubfolders, LogFile, DemoMode, NoKerioFiles)
    End Function

    Private Function Messages(Optional ByVal Folder As String = Nothing) As String()
        ' The ordinal sort of the eight-digit names is also their numeric order.
        Return IO.Directory.GetFiles(IO.Path.Combine(If(Folder, Destination), "#msgs")).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(Name) Name).ToArray
    End Function

    Private Function Message(ByVal Number As Integer, Optional ByVal Folder As String = Nothing) As MimeKit.MimeMessage
        ' Message 13 is read from #msgs\00000013.eml, so this helper and Messages agree on the
        ' eight-digit naming.
        Return MimeKit.MimeMessage.Load(IO.Path.Combine(If(Folder, Destination), "#msgs", Number.ToString("00000000") & ".eml"))
    End Function

    Private Shared Function Part(ByVal Message As MimeKit.MimeMessage, ByVal MimeType As String) As String
        Dim Content As New IO.MemoryStream
        ' Single throws unless exactly one text part has this MIME type, so every call also checks
        ' that there is no second calendar or vCard part; DecodeTo undoes the transfer encoding
        ' before the bytes are read as UTF-8.
        Message.BodyParts.OfType(Of MimeKit.TextPart).Single(Function(Text) Text.ContentType.MimeType = MimeType).Content.DecodeTo(Content)
        Return Text.Encoding.UTF8.GetString(Content.ToArray)
    End Function

    Private Shared Function Attached(ByVal Message As MimeKit.MimeMessage) As String()
        ' The names come back in the order the attachments appear in the message, which the tests
        ' compare as arrays.
        Return Message.Attachments.Select(Function(Entity) Entity.ContentDisposition.FileName).ToArray
    End Function

    Private Function Log(ByVal Suffix As String) As String
        ' A log that was never written reads as "", so Contains fails with a message rather than
        ' an exception and DoesNotContain passes.
        Return If(IO.File.Exists(LogFile & Suffix), IO.File.ReadAllText(LogFile & Suffix), "")
    End Function

    Private Shared Function Item(ByVal ParamArray Headers As String()) As String
        ' Headers are joined with bare LF, then an empty line and the body "Text" follow, the same
        ' layout for every kind of item.
        Return String.Join(vbLf, Headers) & vbLf & vbLf & "Text" & vbLf
    End Function

    Private Shared Function Mail(ByVal Subject As String, Optional ByVal [To] As String = "team@example.com") As String
        ' The Destination header is the value the test for an empty To expects in the migrated
        ' message's To.
        Return Item("From: Anna <anna@example.com>", "To: " & [To], "Destination: sales@example.com", "Subject: " & Subject, "StatusTime: 2026-03-01 10:00:00")
    End Function

    ''' <summary>
    ''' Fax and Voice name fax.tif and voice.wav, so any archive holding them must go through
    ''' WithSampleFiles first.
    ''' </summary>
    Private Shared ReadOnly Fax As String = Item("Type: dvItemTypeFax", "Subject: Lieferschein", "To: einkauf@example.com", "SRFrom: 0711 5550100", "RoutingID: 200", "StatusTime: 2026-03-03 14:15:00", "Image: fax.tif")
    Private Shared ReadOnly Voice As String = Item("Type: dvItemTypeVoice", "Subject: Rückruf", "SRFrom: 0711 5550199", "StatusTime: 2026-03-04 08:05:00", "Content: voice.wav")

    Private Shared Function Appointment(ByVal Subject As String, ByVal ParamArray Recurrence As String()) As String
        ' Any extra line, even one that is not a recurrence field such as "Attachment: fehlt.pdf",
        ' is appended as a header and also switches IsRecurring to True.
        Return Item({"Type: dvItemTypeAppointment", "Subject: " & Subject, "StartTime: 2026-03-02 10:00:00", "StopTime: 2026-03-02 11:00:00", "StatusTime: 2026-03-01 12:00:00", "IsRecurring: " & (Recurrence.Length > 0).ToString, "NoEndDate: True"}.Concat(Recurrence).ToArray)
    End Function

    Private Shared Function Contact(ByVal Name As String, ByVal ParamArray Fields As String()) As String
        ' The name must contain a space: "Kontakt 3" gives FirstName Kontakt and LastName 3, while
        ' a one-word name makes Split(...)(1) throw.
        Return Item({"DisplayName: " & Name, "FirstName: " & Name.Split(" "c)(0), "LastName: " & Name.Split(" "c)(1), "StatusTime: 2026-03-01 10:00:00"}.Concat(Fields).ToArray)
    End Function

    <Fact>
    Public Sub MailFolderMigratesMailsFaxesAndVoiceIntoNumberedMessages()
        ' The second mail has an empty To; the four items in this order give messages 1 to 4.
        Assert.True(Run(WithSampleFiles(Archive("Mail", "", Mail("Eins"), Mail("Zwei", ""), Fax, Voice)), Engine.Datentyp.Mail))

        Assert.Equal({"00000001.eml", "00000002.eml", "00000003.eml", "00000004.eml"}, Messages())
        Assert.Equal("Eins", Message(1).Subject)
        ' The mail with an empty To: gets its Destination.
        Assert.Equal("sales@example.com", Message(2).To.ToString)
        Assert.Equal("Telefax: Lieferschein", Message(3).Subject)
        ' The fax is expected with both a PDF and the original TIFF, in that order.
        Assert.Equal({"Telefaxnachricht.pdf", "Telefaxnachricht.tif"}, Attached(Message(3)))
        Assert.Equal({"Sprachnachricht.wav"}, Attached(Message(4)))
        Assert.True(IO.File.Exists(IO.Path.Combine(Destination, "status.fld")))
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Destination, "#assoc")))
        Assert.True(IO.File.Exists(IO.Path.Combine(Destination, "index.bad")))
        ' The count in the .log covers all four items, faxes and voice messages included.
        Assert.Contains("Anzahl Objekte im Ordner :4", Log(".log"))
    End Sub

    <Fact>
    Public Sub EventsFolderGivesEventWithAlarmAndRecurrence()
        ' The second appointment points to a file that does not exist in the folder, which is what
        ' makes it unconvertible.
        Dim Source As String = Archive("Termine", "dvArchiveDisplayEvents", Item("Type: dvItemTypeAppointment", "Subject: Teamrunde", "StartTime: 2026-03-02 10:00:00", "StopTime: 2026-03-02 11:00:00", "StatusTime: 2026-03-01 12:00:00", "ShowAs: dvBusyShowAsType", "Private: True", "Reminder: 15", "IsRecurring: True", "RecurrenceType: dvWeeklyApptRecType", "Interval: 1", "DayOfWeekMask: 10", "EndDate: 2026-06-29 10:00:00"),
            Appointment("Unlesbar", "Attachment: fehlt.pdf"))
        Assert.True(Run(Source, Engine.Datentyp.Calendar))

        Dim Calendar As String = Part(Message(1), "text/calendar")
        Assert.Contains("BEGIN:VEVENT", Calendar)
        Assert.Contains("SUMMARY:Teamrunde", Calendar)
        Assert.Contains("DTSTART:20260302T100000", Calendar)
        ' The alarm fires 15 minutes before the start.
        Assert.Contains("TRIGGER:-PT15M", Calendar)
        ' DayOfWeekMask 10 is 8 + 2; with Monday as 2 and Wednesday as 8, as DecodeDays(42) below
        ' shows, it gives WE,MO, listed from the high bit down. UNTIL comes from EndDate.
        Assert.Contains("RRULE:FREQ=WEEKLY;UNTIL=20260629T100000;INTERVAL=1;BYDAY=WE,MO", Calendar)
        Assert.Contains("CLASS:PRIVATE", Calendar)
        Assert.Contains("X-MICROSOFT-CDO-BUSYSTATUS:BUSY", Calendar)
        ' An appointment that cannot be converted is logged, not dropped silently.
        Assert.Equal({"00000001.eml"}, Messages())
        Assert.Contains("Zieldatentyp: Kalender", Log(".logma"))
        Assert.Contains("Betreff     : Unlesbar", Log(".logma"))
    End Sub

    <Fact>
    Public Sub RecurrenceRulesFollowTheSourcePattern()
        Dim Source As String = Archive("Termine", "dvArchiveDisplayEvents",
            Appointment("Werktags", "RecurrenceType: dvDailyApptRecType", "RecurrenceSubType: dvDailyWeekdaysType", "DayOfWeekMask: 62"),
            Appointment("Monatlich", "RecurrenceType: dvMonthlyApptRecType", "RecurrenceSubType: dvDayOfMonth", "Interval: 2", "DayOfMonth: 15"),
            Appointment("Jährlich", "RecurrenceType: dvYearlyApptRecType", "RecurrenceSubType: dvDayOfMonth", "MonthOfYear: 4", "DayOfMonth: 17"),
            Appointment("Zweiter Montag", "RecurrenceType: dvMonthlyApptRecType", "RecurrenceSubType: dvMonthNthDayType"))
        Assert.True(Run(Source, Engine.Datentyp.Calendar))

        ' Mask 62 is 2 + 4 + 8 + 16 + 32, Monday to Friday, again written from Friday down; the
        ' trailing vbCrLf makes sure nothing follows in the rule.
        Assert.Contains("RRULE:FREQ=DAILY;BYDAY=FR,TH,WE,TU,MO" & vbCrLf, Part(Message(1), "text/calendar"))
        Assert.Contains("RRULE:FREQ=MONTHLY;INTERVAL=2;BYMONTHDAY=15" & vbCrLf, Part(Message(2), "text/calendar"))
        ' The source month is raised by one.
        Assert.Contains("RRULE:FREQ=YEARLY;BYMONTHDAY=17;BYMONTH=5" & vbCrLf, Part(Message(3), "text/calendar"))
        ' The nth weekday is not carried over: the rule keeps only its frequency, and .logma says so.
        Assert.Contains("RRULE:FREQ=MONTHLY" & vbCrLf, Part(Message(4), "text/calendar"))
        ' The expected text must match the Engine's log line character for character.
        Assert.Contains("Terminwiederholung konnte nicht eignetragen werden", Log(".logma"))
        Assert.Contains("Zweiter Montag", Log(".logma"))
    End Sub

    <Fact>
    Public Sub TasksFolderGivesTodoWithStatusAndPercentage()
        ' Tasks arrive as dvItemTypeNewsgroupPost items; TaskStatus 2 is expected to give
        ' COMPLETED, while the second task's TaskStatus 1 leaves it open.
        Dim Source As String = Archive("Aufgaben", "dvArchiveDisplayTasks", Item("Type: dvItemTypeNewsgroupPost", "Subject: Bericht", "StartTime: 2026-03-02 08:00:00", "DateCompleted: 2026-03-20 17:00:00", "StatusTime: 2026-03-02 08:00:00", "TaskStatus: 2", "Percentage: 40", "Reminder: -1"),
            Item("Type: dvItemTypeNewsgroupPost", "Subject: Offen", "StartTime: 2026-03-02 08:00:00", "StatusTime: 2026-03-02 08:00:00", "TaskStatus: 1", "Reminder: 30"))
        Assert.True(Run(Source, Engine.Datentyp.Task))

        Dim Calendar As String = Part(Message(1), "text/calendar")
        Assert.Contains("BEGIN:VTODO", Calendar)
        Assert.Contains("SUMMARY:Bericht", Calendar)
        Assert.Contains("STATUS:COMPLETED", Calendar)
        Assert.Contains("PERCENT-COMPLETE:40", Calendar)
        Assert.Contains("COMPLETED:20260320T170000", Calendar)
        ' A negative reminder gives no alarm.
        Assert.DoesNotContain("VALARM", Calendar)
        ' An open task without a completion date is written without one, its alarm before the start.
        Dim Open As String = Part(Message(2), "text/calendar")
        Assert.DoesNotContain("COMPLETED:", Open)
        Assert.Contains("TRIGGER:-PT30M", Open)
    End Sub

    <Fact>
    Public Sub ContactsFolderGivesVCards()
        Dim Source As String = Archive("Kontakte", "dvArchiveDisplayContacts",
            Contact("Anna Berger", "Company: Beispiel GmbH", "Department: Einkauf", "PhoneOffice: 0711 5550100", "PhoneMobile: 0170 5550101", "EMail: anna@example.com", "Street: Hauptstraße 1", "City: Stuttgart", "Picture: anna.png"),
            Contact("Jonas Keller", "PhonePrivate: 089 5550200", "HomeStreet: Lindenweg 5", "HomeCity: München"))
        ' The picture is written after Archive, which creates only .eml files and archive.txt, and
        ' before Run. The stub vCardPhoto takes the type from the extension, so TYPE=PNG follows
        ' from the name alone.
        IO.File.WriteAllBytes(IO.Path.Combine(Source, "anna.png"), {137, 80, 78, 71})
        Assert.True(Run(Source, Engine.Datentyp.Adress))

        Dim Anna As String = Part(Message(1), "text/vcard")
        Assert.Equal("Anna Berger", Message(1).Subject)
        Assert.Contains("N:Berger;Anna" & vbCrLf, Anna)
        ' Office is empty, so the third ORG part leaves a trailing ";".
        Assert.Contains("ORG:Beispiel GmbH;Einkauf;" & vbCrLf, Anna)
        Assert.Contains("TEL;WORK:0711 5550100" & vbCrLf, Anna)
        Assert.Contains("TEL;CELL:0170 5550101" & vbCrLf, Anna)
        Assert.Contains("EMAIL;INTERNET:anna@example.com" & vbCrLf, Anna)
        ' The ß in the street is outside ASCII, so the stub writer switches the whole entry to
        ' quoted-printable; ß is C3 9F in UTF-8. The two leading empty parts and the empty region,
        ' postal code and country give ";;" before the street and ";;;" at the end.
        Assert.Contains("ADR;WORK;CHARSET=UTF-8;ENCODING=QUOTED-PRINTABLE:;;Hauptstra=C3=9Fe 1;Stuttgart;;;" & vbCrLf, Anna)
        Assert.Contains("PHOTO;ENCODING=BASE64;TYPE=PNG:", Anna)
        Dim Jonas As String = Part(Message(2), "text/vcard")
        Assert.Contains("TEL;HOME:089 5550200" & vbCrLf, Jonas)
        Assert.Contains("ADR;HOME;CHARSET=UTF-8;ENCODING=QUOTED-PRINTABLE:;;Lindenweg 5;M=C3=BCnchen;;;" & vbCrLf, Jonas)
    End Sub

    <Fact>
    Public Sub ContactsBeforeVersion10TakeTheFixedProperties()
        ' The variable lives in the process environment, so the Finally must clear it before the
        ' other tests of the class run.
        Environment.SetEnvironmentVariable("DAVID_MAJORVERSION", "9")
        Try
            Assert.True(Run(Archive("Kontakte", "dvArchiveDisplayContacts", Contact("Anna Berger", "Department: Einkauf", "PhoneOffice: 0711 5550100", "HomeCity: Stuttgart")), Engine.Datentyp.Adress))
        Finally
            Environment.SetEnvironmentVariable("DAVID_MAJORVERSION", Nothing)
        End Try

        Dim Anna As String = Part(Message(1), "text/vcard")
        ' PhoneOffice is written as preferred and as default number; department and home address
        ' are only read from version 10 on.
        Assert.Contains("TEL;PREF:0711 5550100" & vbCrLf & "TEL:0711 5550100" & vbCrLf, Anna)
        Assert.DoesNotContain("Einkauf", Anna)
        Assert.DoesNotContain("Stuttgart", Anna)
        Assert.Contains("David < V10 gefunden", Log(".log"))
    End Sub

    <Fact>
    Public Sub ReminderWrapsMailFaxAndVoiceWithATodo()
        ' Of the four items only the appointment has a type the reminder folder refuses, so three
        ' messages are expected.
        Assert.True(Run(WithSampleFiles(Archive("Wiedervorlage", "", Mail("Eins"), Fax, Voice, Appointment("Termin"))), Engine.Datentyp.Reminder))

        Assert.Equal(3, Messages().Length)
        Assert.Equal({"Email.eml"}, Attached(Message(1)))
        Assert.Equal({"Telefax.pdf"}, Attached(Message(2)))
        Assert.Equal({"Sprachnachricht.wav"}, Attached(Message(3)))
        For Number As Integer = 1 To 3
            Assert.StartsWith("Wiedervorlage ", Message(Number).Subject)
            Assert.Contains("BEGIN:VTODO", Part(Message(Number), "text/calendar"))
        Next
        Assert.Contains("DTSTART:20260303T141500", Part(Message(2), "text/calendar"))
        ' The appointment is rejected.
        Assert.Contains("1 Objekt mit falschem Datenyp 'dvItemTypeAppointment' verworfen", Log(".logma"))
    End Sub

    <Fact>
    Public Sub AutoWithSubfoldersFollowsEachFoldersDisplayType()
        Dim Source As String = Archive("Postfach", "", Mail("Eins"))
        ' The returned paths are not needed: with IncludeSubfolders each child is expected in the
        ' destination name plus "_" and the folder's last name.
        Archive("Postfach/Termine", "dvArchiveDisplayEvents", Appointment("Termin"))
        Archive("Postfach/Kontakte", "dvArchiveDisplayContacts", Contact("Anna Berger"))
        Assert.True(Run(Source, Engine.Datentyp.Auto, IncludeSubfolders:=True))

        Assert.Equal("Eins", Message(1).Subject)
        Assert.Contains("BEGIN:VEVENT", Part(Message(1, Destination & "_Termine"), "text/calendar"))
        Assert.Contains("FN:Anna Berger", Part(Message(1, Destination & "_Kontakte"), "text/vcard"))
        ' T2 is the same first line the Theory below expects for a Calendar folder, so the display
        ' type decided the folder type here.
        Assert.Equal("T2", IO.File.ReadLines(IO.Path.Combine(Destination & "_Termine", "status.fld")).First)
        Assert.True(IO.File.Exists(IO.Path.Combine(Destination & "_Kontakte", "index.bad")))
    End Sub

    <Fact>
    Public Sub NoKerioFilesWritesOnlyMessages()
        Assert.True(Run(Archive("Mail", "", Mail("Eins")), Engine.Datentyp.Mail, NoKerioFiles:=True))

        ' Only the #msgs folder may exist: no status.fld, #assoc or index files.
        Assert.Equal({"#msgs"}, IO.Directory.GetFileSystemEntries(Destination).Select(AddressOf IO.Path.GetFileName))
        Assert.Equal({"00000001.eml"}, Messages())
    End Sub

    <Fact>
    Public Sub DemoModeMigratesFiveMessagesAndSixContacts()
        ' Seven mails and eight contacts lie above the limits, so the expected counts show the cap
        ' of 5 messages and 6 contacts per folder.
        Dim Source As String = Archive("Demo", "", Enumerable.Range(1, 7).Select(Function(Number) Mail("Mail " & Number)).ToArray)
        Archive("Demo/Kontakte", "dvArchiveDisplayContacts", Enumerable.Range(1, 8).Select(Function(Number) Contact("Kontakt " & Number)).ToArray)
        Assert.True(Run(Source, Engine.Datentyp.Auto, IncludeSubfolders:=True, DemoMode:=True))

        Assert.Equal(5, Messages().Length)
        Assert.Equal(6, Messages(Destination & "_Kontakte").Length)
    End Sub

    <Fact>
    Public Sub MissingSourceFolderFailsWithAnErrorLogLine()
        ' The source folder is never created; the run must return False, log to .err and leave no
        ' destination behind.
        Assert.False(Run(IO.Path.Combine(Root, "fehlt"), Engine.Datentyp.Mail))

        Assert.Contains("Fehler bei der DVAPI Anmeldung", Log(".err"))
        Assert.False(IO.Directory.Exists(Destination))
    End Sub

    <Theory>
    <InlineData(Engine.Datentyp.Mail, "T0")>
    <InlineData(Engine.Datentyp.Adress, "T1")>
    <InlineData(Engine.Datentyp.Calendar, "T2")>
    <InlineData(Engine.Datentyp.Task, "T3")>
    <InlineData(Engine.Datentyp.Note, "T3")>
    <InlineData(Engine.Datentyp.Reminder, Nothing)>
    Public Sub StatusFldStartsWithTheFolderType(ByVal Datentyp As Engine.Datentyp, ByVal FirstLine As String)
        ' The archive has no items, so status.fld comes only from the folder type; ReadLines
        ' throws if the file is missing, so even Reminder needs the file, and an empty one gives
        ' Nothing.
        Assert.True(Run(Archive("Leer", ""), Datentyp))

        Assert.Equal(FirstLine, IO.File.ReadLines(IO.Path.Combine(Destination, "status.fld")).FirstOrDefault)
    End Sub

    <Fact>
    Public Sub ExistingDestinationKeepsNumberingAndGetsReindexed()
        ' With messages 7 and 12 already present the new mail is expected as 13, one past the
        ' highest number, not 3, one past the count.
        IO.Directory.CreateDirectory(IO.Path.Combine(Destination, "#msgs"))
        For Each Name As String In {"00000007.eml", "00000012.eml"}
            IO.File.WriteAllText(IO.Path.Combine(Destination, "#msgs", Name), "")
        Next
        IO.File.WriteAllText(IO.Path.Combine(Destination, "index.fld"), "")
        Assert.True(Run(Archive("Mail", "", Mail("Eins")), Engine.Datentyp.Mail))

        Assert.Equal("Eins", Message(13).Subject)
        Assert.False(IO.File.Exists(IO.Path.Combine(Destination, "index.fld")))
        Assert.True(IO.File.Exists(IO.Path.Combine(Destination, "index.bad")))
    End Sub

    <Fact>
    Public Sub InoxisionDatAddsASecondCopyUnderTheReplacedPath()
        ' The settings file sits next to the test binaries, outside Root, so Dispose would not
        ' remove it and the Finally deletes it.
        Dim Settings As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "inoxision.dat")
        IO.File.WriteAllText(Settings, "Kerio|Kopie" & vbCrLf)
        Try
            Assert.True(Run(Archive("Mail", "", Mail("Eins"), Mail("Zwei")), Engine.Datentyp.Mail))
        Finally
            IO.File.Delete(Settings)
        End Try

        Assert.Equal(2, Messages().Length)
        ' Replacing Kerio with Kopie turns Root\Kerio\Mail into Root\Kopie\Mail, where the copies
        ' are named by 36-character GUIDs rather than by number.
        Dim Copies As String() = IO.Directory.GetFiles(IO.Path.Combine(Root, "Kopie", "Mail"), "*.eml")
        Assert.Equal(2, Copies.Length)
        Assert.All(Copies, Sub(Copy) Assert.Matches("^[0-9a-f-]{36}\.eml$", IO.Path.GetFileName(Copy)))
    End Sub

    <Fact>
    Public Sub ItemsOfTheWrongTypeAreLoggedAndSkipped()
        Assert.True(Run(Archive("Mail", "", Mail("Eins"), Appointment("Termin")), Engine.Datentyp.Mail))

        Assert.Equal({"00000001.eml"}, Messages())
        Assert.Contains("1 Objekt mit falschem Datenyp 'dvItemTypeAppointment' verworfen", Log(".logma"))
        Assert.Contains("Betreff     : Termin", Log(".logma"))
    End Sub

    <Fact>
    Public Sub DecodeDaysAddsDaysFromSaturdayDown()
        ' 42 is 32 + 8 + 2; with Sunday as bit 1, that is Friday, Wednesday and Monday, returned
        ' from the highest bit down. A mask of 0 gives no days.
        Assert.Equal(New DayOfWeek() {DayOfWeek.Friday, DayOfWeek.Wednesday, DayOfWeek.Monday}, New Engine().DecodeDays(42).Select(Function(Day) Day.DayOfWeek).ToArray)
        Assert.Empty(New Engine().DecodeDays(0))
    End Sub

    <Fact>
    Public Sub ProgressDialogPaintsItsLabelsOnRefresh()
        Using Dialog As New Form1
            Dialog.Show()
            ' The lookup is by control name, so renaming Label1 makes this Nothing and the
            ' AddHandler fails.
            Dim Label As Control = Dialog.Controls("Label1")
            Dim Painted As Boolean = False
            AddHandler Label.Paint, Sub() Painted = True
            Label.Text = "Fortschritt - Nachricht 1 von 2"
            ' Refresh invalidates the form and its children and repaints them at once, so the
            ' Paint handler has run before the assert.
            Dialog.Refresh()

            Assert.True(Painted)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Destination and the logs lie inside Root, so this one recursive delete removes
        ' everything a test wrote there.
        If IO.Directory.Exists(Root) Then IO.Directory.Delete(Root, True)
    End Sub
End Class
