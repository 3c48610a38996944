' Stand-in for the David API (DVOBJAPILib and DvApi32), see README.md: archives are folders on
' disk, each *.eml file one item with its properties as "Name: value" header lines.

Namespace DVOBJAPILib

    ''' <summary>
    ''' The API object that CreateObject("DVOBJAPILib.DvISEApi") makes. Logon accepts any
    ''' credentials; MajorVersion is DAVID_MAJORVERSION, else 10.
    ''' </summary>
    <ProgId("DVOBJAPILib.DvISEApi")>
    Public Class DvISEApi
        Implements DvApi32.IApplication

        Public Property LoginOptions As DvApi32.DvLoginOptions Implements DvApi32.IApplication.LoginOptions

        Public Function Logon(ByVal Server As String, ByVal Instance As String, ByVal User As String, ByVal Password As String, ByVal Domain As String, ByVal Options As String) As DvApi32.Account Implements DvApi32.IApplication.Logon
            Return New DvApi32.Account
        End Function

        Public ReadOnly Property MajorVersion As Integer Implements DvApi32.IApplication.MajorVersion
            Get
                Return CInt(If(Environment.GetEnvironmentVariable("DAVID_MAJORVERSION"), "10"))
            End Get
        End Property
    End Class

End Namespace

Namespace DvApi32

    Public Enum DvLoginOptions
        dvLoginMainInstance = 1
    End Enum

    Public Enum DvArchiveDisplayTypes
        dvArchiveDisplayMail = 1
        dvArchiveDisplayFaxes
        dvArchiveDisplayVoice
        dvArchiveDisplaySMS
        dvArchiveDisplayEvents
        dvArchiveDisplayTasks
        dvArchiveDisplayNotes
        dvArchiveDisplayContacts
    End Enum

    Public Enum DvItemTypes
        dvItemTypeMail = 1
        dvItemTypeFax
        dvItemTypeVoice
        dvItemTypeAppointment
        dvItemTypeTask
        dvItemTypeNewsgroupPost
    End Enum

    Public Enum DvShowAsType
        dvFreeShowAsType = 1
        dvBusyShowAsType
    End Enum

    Public Enum DvRecurrenceType
        dvDailyApptRecType = 1
        dvWeeklyApptRecType
        dvMonthlyApptRecType
        dvYearlyApptRecType
    End Enum

    Public Enum DvRecurrenceSubType
        dvDailyEveryType = 1
        dvDailyWeekdaysType
        dvDayOfMonth
        dvMonthNthDayType
    End Enum

    Public Interface IApplication
        Property LoginOptions As DvLoginOptions
        Function Logon(ByVal Server As String, ByVal Instance As String, ByVal User As String, ByVal Password As String, ByVal Domain As String, ByVal Options As String) As Account
        ReadOnly Property MajorVersion As Integer
    End Interface

    Public Class Account

        ''' <summary>
        ''' Opens the archive folder of that path; a folder that does not exist throws.
        ''' </summary>
        Public Function ArchiveFromID(ByVal ID As String) As Archive
            If Not IO.Directory.Exists(ID) Then Throw New IO.DirectoryNotFoundException("Archiv nicht gefunden: " & ID)
            Return New Archive With {.ID = ID}
        End Function

        ''' <summary>
        ''' The folder in DAVID_ROOT, else the system's temp folder.
        ''' </summary>
        Public ReadOnly Property DavidRoot As String
            Get
                Return If(Environment.GetEnvironmentVariable("DAVID_ROOT"), IO.Path.GetTempPath())
            End Get
        End Property
    End Class

    Public Class Archive
        Public ID As String

        ''' <summary>
        ''' The ID as the Windows path that the server reports.
        ''' </summary>
        Public ReadOnly Property FullPath As String
            Get
                Return ID.Replace("/", "\")
            End Get
        End Property

        ''' <summary>
        ''' The DisplayType line of archive.txt; a folder without it is a mail folder.
        ''' </summary>
        Public ReadOnly Property DisplayType As DvArchiveDisplayTypes
            Get
                Dim Settings As String = IO.Path.Combine(ID, "archive.txt")
                If Not IO.File.Exists(Settings) Then Return DvArchiveDisplayTypes.dvArchiveDisplayMail
                Return ItemFile.Member(Of DvArchiveDisplayTypes)(Settings, "DisplayType")
            End Get
        End Property

        Public ReadOnly Property AllItems As MessageItems
            Get
                Return New MessageItems With {.Files = Files()}
            End Get
        End Property

        Public ReadOnly Property AddressBook As AddressBook
            Get
                Dim Book As New AddressBook
                For Each File As String In Files()
                    Book.Add(New Address With {.AddressItem = New AddressItem With {.File = File}})
                Next
                Return Book
            End Get
        End Property

        Private Function Files() As String()
            Dim Names As String() = IO.Directory.GetFiles(ID, "*.eml")
            Array.Sort(Names, StringComparer.Ordinal)
            Return Names
        End Function
    End Class

    Public Class MessageItems
        Friend Files As String()

        Public ReadOnly Property Count As Integer
            Get
                Return Files.Length
            End Get
        End Property

        ''' <summary>
        ''' The item at a 0-based index, as the class of its Type.
        ''' </summary>
        Public Function Item(ByVal Index As Integer) As MessageItem
            Dim Found As MessageItem
            Select Case New MessageItem With {.File = Files(Index)}.Type
                Case DvItemTypes.dvItemTypeFax
                    Found = New FaxItem
                Case DvItemTypes.dvItemTypeVoice
                    Found = New VoiceItem
                Case DvItemTypes.dvItemTypeAppointment
                    Found = New CalendarItem
                Case DvItemTypes.dvItemTypeTask, DvItemTypes.dvItemTypeNewsgroupPost
                    Found = New TaskItem
                Case Else
                    Found = New MailItem
            End Select
            Found.File = Files(Index)
            Return Found
        End Function
    End Class

    ''' <summary>
    ''' One item file. Its path is the only field, so that the native export receives it as
    ''' char*; every property reads its header from the file when asked.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Class MessageItem
        Friend File As String

        ''' <summary>
        ''' A file without a Type header is a mail.
        ''' </summary>
        Public ReadOnly Property Type As DvItemTypes
            Get
                If ItemFile.Header(File, "Type") = "" Then Return DvItemTypes.dvItemTypeMail
                Return ItemFile.Member(Of DvItemTypes)(File, "Type")
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return ItemFile.Header(File, "Subject")
            End Get
        End Property

        Public ReadOnly Property [To] As String
            Get
                Return ItemFile.Header(File, "To")
            End Get
        End Property

        Public ReadOnly Property From As Sender
            Get
                Return New Sender With {.Text = ItemFile.Header(File, "From")}
            End Get
        End Property

        Public ReadOnly Property Destination As String
            Get
                Return ItemFile.Header(File, "Destination")
            End Get
        End Property

        Public ReadOnly Property StatusTime As String
            Get
                Return ItemFile.Header(File, "StatusTime")
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields With {.File = File}
            End Get
        End Property

        Public ReadOnly Property Image As String
            Get
                Return ItemFile.Path(File, "Image")
            End Get
        End Property

        Public ReadOnly Property Content As String
            Get
                Return ItemFile.Path(File, "Content")
            End Get
        End Property

        Public ReadOnly Property StartTime As String
            Get
                Return ItemFile.Header(File, "StartTime")
            End Get
        End Property

        Public ReadOnly Property StopTime As String
            Get
                Return ItemFile.Header(File, "StopTime")
            End Get
        End Property

        Public ReadOnly Property AllDayEvent As Boolean
            Get
                Return ItemFile.Flag(File, "AllDayEvent")
            End Get
        End Property

        Public ReadOnly Property BodyText As BodyText
            Get
                Return New BodyText With {.PlainText = ItemFile.Body(File)}
            End Get
        End Property

        Public ReadOnly Property Location As String
            Get
                Return ItemFile.Header(File, "Location")
            End Get
        End Property

        Public ReadOnly Property Options As Options
            Get
                Return New Options With {.Priority = ItemFile.Number(File, "Priority")}
            End Get
        End Property

        Public ReadOnly Property ShowAs As DvShowAsType
            Get
                Return ItemFile.Member(Of DvShowAsType)(File, "ShowAs")
            End Get
        End Property

        Public ReadOnly Property Reminder As Integer
            Get
                Return ItemFile.Number(File, "Reminder")
            End Get
        End Property

        Public ReadOnly Property IsRecurring As Boolean
            Get
                Return ItemFile.Flag(File, "IsRecurring")
            End Get
        End Property

        Public ReadOnly Property RecurrencePattern As RecurrencePattern
            Get
                Return New RecurrencePattern With {.File = File}
            End Get
        End Property

        Public ReadOnly Property [Private] As Boolean
            Get
                Return ItemFile.Flag(File, "Private")
            End Get
        End Property

        ''' <summary>
        ''' One attachment for each Attachment header, a file in the item's folder.
        ''' </summary>
        Public ReadOnly Property Attachments As List(Of Attachment)
            Get
                Return ItemFile.Headers(File, "Attachment").Select(Function(Name) New Attachment With {._Path = IO.Path.Combine(IO.Path.GetDirectoryName(File), Name), .DisplayName = Name}).ToList
            End Get
        End Property

        Public ReadOnly Property DateCompleted As String
            Get
                Return ItemFile.Header(File, "DateCompleted")
            End Get
        End Property

        Public ReadOnly Property TaskStatus As Integer
            Get
                Return ItemFile.Number(File, "TaskStatus")
            End Get
        End Property

        Public ReadOnly Property Percentage As Integer
            Get
                Return ItemFile.Number(File, "Percentage")
            End Get
        End Property
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Class MailItem
        Inherits MessageItem
    End Class

    Public Class FaxItem
        Inherits MessageItem
    End Class

    Public Class VoiceItem
        Inherits MessageItem
    End Class

    Public Class CalendarItem
        Inherits MessageItem
    End Class

    Public Class TaskItem
        Inherits MessageItem
    End Class

    Public Class Sender
        Friend Text As String

        ''' <summary>
        ''' The address in the From header, between angle brackets where it has them.
        ''' </summary>
        Public ReadOnly Property EMail As String
            Get
                Dim Start As Integer = Text.LastIndexOf("<"c)
                If Start < 0 Then Return Text
                Return Text.Substring(Start + 1).TrimEnd(">"c).Trim
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class Fields
        Friend File As String

        Public Function Item(ByVal Name As String) As Field
            Return New Field With {.Value = ItemFile.Header(File, Name)}
        End Function
    End Class

    Public Class Field
        Public Value As String
    End Class

    Public Class BodyText
        Public PlainText As String
    End Class

    Public Class Options
        Public Priority As Integer
    End Class

    Public Class Attachment
        Public _Path As String
        Public DisplayName As String
    End Class

    Public Class RecurrencePattern
        Friend File As String

        Public ReadOnly Property RecurrenceType As DvRecurrenceType
            Get
                Return ItemFile.Member(Of DvRecurrenceType)(File, "RecurrenceType")
            End Get
        End Property

        Public ReadOnly Property RecurrenceSubType As DvRecurrenceSubType
            Get
                Return ItemFile.Member(Of DvRecurrenceSubType)(File, "RecurrenceSubType")
            End Get
        End Property

        Public ReadOnly Property Interval As Integer
            Get
                Return ItemFile.Number(File, "Interval")
            End Get
        End Property

        Public ReadOnly Property DayOfWeekMask As Integer
            Get
                Return ItemFile.Number(File, "DayOfWeekMask")
            End Get
        End Property

        Public ReadOnly Property DayOfMonth As Integer
            Get
                Return ItemFile.Number(File, "DayOfMonth")
            End Get
        End Property

        Public ReadOnly Property MonthOfYear As Integer
            Get
                Return ItemFile.Number(File, "MonthOfYear")
            End Get
        End Property

        Public ReadOnly Property NoEndDate As Boolean
            Get
                Return ItemFile.Flag(File, "NoEndDate")
            End Get
        End Property

        Public ReadOnly Property EndDate As String
            Get
                Return ItemFile.Header(File, "EndDate")
            End Get
        End Property
    End Class

    Public Class AddressBook
        Inherits List(Of Address)
    End Class

    Public Class Address
        Public AddressItem As AddressItem
    End Class

    ''' <summary>
    ''' One contact file of an address book; each property reads the header of its name.
    ''' </summary>
    Public Class AddressItem
        Friend File As String

        Public Function GetField(ByVal Name As String) As String
            Return ItemFile.Header(File, Name)
        End Function

        Public ReadOnly Property Subject As String
            Get
                Return GetField("Subject")
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return GetField("DisplayName")
            End Get
        End Property

        Public ReadOnly Property Birthday As String
            Get
                Return GetField("Birthday")
            End Get
        End Property

        Public ReadOnly Property FirstName As String
            Get
                Return GetField("FirstName")
            End Get
        End Property

        Public ReadOnly Property LastName As String
            Get
                Return GetField("LastName")
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return GetField("Title")
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return GetField("Notes")
            End Get
        End Property

        Public ReadOnly Property PhoneMobile As String
            Get
                Return GetField("PhoneMobile")
            End Get
        End Property

        Public ReadOnly Property FaxNumber As String
            Get
                Return GetField("FaxNumber")
            End Get
        End Property

        Public ReadOnly Property PhonePrivate As String
            Get
                Return GetField("PhonePrivate")
            End Get
        End Property

        Public ReadOnly Property PhoneOffice As String
            Get
                Return GetField("PhoneOffice")
            End Get
        End Property

        Public ReadOnly Property EMail As String
            Get
                Return GetField("EMail")
            End Get
        End Property

        Public ReadOnly Property WebSite As String
            Get
                Return GetField("WebSite")
            End Get
        End Property

        Public ReadOnly Property Company As String
            Get
                Return GetField("Company")
            End Get
        End Property

        Public ReadOnly Property Street As String
            Get
                Return GetField("Street")
            End Get
        End Property

        Public ReadOnly Property ZipCode As String
            Get
                Return GetField("ZipCode")
            End Get
        End Property

        Public ReadOnly Property City As String
            Get
                Return GetField("City")
            End Get
        End Property

        Public ReadOnly Property State As String
            Get
                Return GetField("State")
            End Get
        End Property

        Public ReadOnly Property Country As String
            Get
                Return GetField("Country")
            End Get
        End Property

        Public ReadOnly Property Picture As String
            Get
                Return ItemFile.Path(File, "Picture")
            End Get
        End Property

        Public ReadOnly Property StatusTime As String
            Get
                Return GetField("StatusTime")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reads an item file: "Name: value" header lines up to the first blank line, then the body.
    ''' A missing header reads as empty, 0 or False.
    ''' </summary>
    Friend Module ItemFile

        Function Headers(ByVal File As String, ByVal Name As String) As List(Of String)
            Dim Values As New List(Of String)
            For Each Line As String In IO.File.ReadLines(File)
                If Line.Trim = "" Then Exit For
                Dim Colon As Integer = Line.IndexOf(":"c)
                If Colon > 0 AndAlso String.Equals(Line.Substring(0, Colon).Trim, Name, StringComparison.OrdinalIgnoreCase) Then
                    Values.Add(Line.Substring(Colon + 1).Trim)
                End If
            Next
            Return Values
        End Function

        Function Header(ByVal File As String, ByVal Name As String) As String
            Return If(Headers(File, Name).FirstOrDefault, "")
        End Function

        Function Body(ByVal File As String) As String
            Dim Lines As String() = IO.File.ReadAllLines(File)
            Dim Blank As Integer = Array.FindIndex(Lines, Function(Line) Line.Trim = "")
            If Blank < 0 Then Return ""
            Return String.Join(vbCrLf, Lines.Skip(Blank + 1))
        End Function

        Function Number(ByVal File As String, ByVal Name As String) As Integer
            Return CInt(Val(Header(File, Name)))
        End Function

        Function Flag(ByVal File As String, ByVal Name As String) As Boolean
            Dim Value As String = Header(File, Name)
            Return Value <> "" AndAlso CBool(Value)
        End Function

        ''' <summary>
        ''' An enum header, written as the member's name.
        ''' </summary>
        Function Member(Of T As Structure)(ByVal File As String, ByVal Name As String) As T
            Dim Value As String = Header(File, Name)
            If Value = "" Then Return Nothing
            Return [Enum].Parse(GetType(T), Value)
        End Function

        ''' <summary>
        ''' A header that names a file in the item's folder, as that file's full path.
        ''' </summary>
        Function Path(ByVal File As String, ByVal Name As String) As String
            Dim Value As String = Header(File, Name)
            If Value = "" Then Return ""
            Return IO.Path.Combine(IO.Path.GetDirectoryName(File), Value)
        End Function
    End Module

End Namespace
