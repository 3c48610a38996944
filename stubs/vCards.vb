' Replacement for the vCards library (namespace vCards), see README.md: a vCard 2.1 writer with the
' members that Engine calls.

Namespace vCards

    <Flags>
    Public Enum vCardPhoneTypes
        [Default] = 0
        Cellular = 1
        Fax = 2
        Home = 4
        Preferred = 8
        Voice = 16
        Car = 32
        ISDN = 64
        Pager = 128
        Work = 256
    End Enum

    Public Enum vCardEmailAddressType
        Internet
        AOL
    End Enum

    Public Enum vCardWebsiteTypes
        [Default]
    End Enum

    Public Enum vCardDeliveryAddressTypes
        Domestic
        Home
        Work
    End Enum

    Public Class vCardNote
        Public ReadOnly Text As String

        Public Sub New(ByVal Text As String)
            Me.Text = Text
        End Sub
    End Class

    Public Class vCardPhone
        Public ReadOnly FullNumber As String
        Public ReadOnly PhoneType As vCardPhoneTypes

        Public Sub New(ByVal FullNumber As String, ByVal PhoneType As vCardPhoneTypes)
            Me.FullNumber = FullNumber
            Me.PhoneType = PhoneType
        End Sub
    End Class

    Public Class vCardEmailAddress
        Public ReadOnly Address As String
        Public ReadOnly EmailType As vCardEmailAddressType

        Public Sub New(ByVal Address As String, ByVal EmailType As vCardEmailAddressType)
            Me.Address = Address
            Me.EmailType = EmailType
        End Sub
    End Class

    Public Class vCardWebsite
        Public ReadOnly Url As String

        ''' <summary>
        ''' The website type is ignored here and no type is kept, unlike the vCards library's
        ''' vCardWebsite, which stores the type it is given.
        ''' </summary>
        Public Sub New(ByVal Url As String, ByVal WebsiteType As vCardWebsiteTypes)
            Me.Url = Url
        End Sub
    End Class

    Public Class vCardDeliveryAddress
        Public AddressType As vCardDeliveryAddressTypes
        Public Street As String
        Public PostalCode As String
        Public City As String
        Public Region As String
        Public Country As String
    End Class

    ''' <summary>
    ''' A picture, read from its file when it is made.
    ''' </summary>
    Public Class vCardPhoto
        Public ReadOnly Data As Byte()
        Public ReadOnly ImageType As String

        Public Sub New(ByVal Path As String)
            Data = IO.File.ReadAllBytes(Path)
            ImageType = IO.Path.GetExtension(Path).TrimStart("."c).ToUpperInvariant.Replace("JPG", "JPEG")
        End Sub
    End Class

    Public Class vCard
        Public BirthDate As Date?
        Public DisplayName As String
        Public GivenName As String
        Public FamilyName As String
        Public Title As String
        Public Organization As String
        Public Department As String
        Public Office As String
        Public ReadOnly Notes As New List(Of vCardNote)
        Public ReadOnly Phones As New List(Of vCardPhone)
        Public ReadOnly EmailAddresses As New List(Of vCardEmailAddress)
        Public ReadOnly Websites As New List(Of vCardWebsite)
        Public ReadOnly DeliveryAddresses As New List(Of vCardDeliveryAddress)
        Public ReadOnly Photos As New List(Of vCardPhoto)
    End Class

    ''' <summary>
    ''' Writes a card as vCard 2.1. Entries with an empty value are left out; a value outside
    ''' ASCII or with line breaks is written as UTF-8 in quoted-printable.
    ''' </summary>
    Public Class vCardStandardWriter

        Private Shared ReadOnly PhoneTypeNames As String() = {"CELL", "FAX", "HOME", "PREF", "VOICE", "CAR", "ISDN", "PAGER", "WORK"}

        Public Sub Write(ByVal Card As vCard, ByVal Output As IO.TextWriter, ByVal Charset As String)
            Output.Write("BEGIN:VCARD" & vbCrLf & "VERSION:2.1" & vbCrLf)
            Entry(Output, "N", Card.FamilyName, Card.GivenName)
            Entry(Output, "FN", Card.DisplayName)
            Entry(Output, "TITLE", Card.Title)
            Entry(Output, "ORG", Card.Organization, Card.Department, Card.Office)
            If Card.BirthDate.HasValue Then Entry(Output, "BDAY", Card.BirthDate.Value.ToString("yyyy-MM-dd"))
            For Each Note As vCardNote In Card.Notes
                Entry(Output, "NOTE", Note.Text)
            Next
            For Each Phone As vCardPhone In Card.Phones
                Dim Types As String = String.Concat(PhoneTypeNames.Where(Function(Name, Bit) (Phone.PhoneType And (1 << Bit)) <> 0).Select(Function(Name) ";" & Name))
                Entry(Output, "TEL" & Types, Phone.FullNumber)
            Next
            For Each Mail As vCardEmailAddress In Card.EmailAddresses
                Entry(Output, "EMAIL;" & Mail.EmailType.ToString.ToUpperInvariant, Mail.Address)
            Next
            For Each Site As vCardWebsite In Card.Websites
                Entry(Output, "URL", Site.Url)
            Next
            For Each Address As vCardDeliveryAddress In Card.DeliveryAddresses
                Dim Type As String = If(Address.AddressType = vCardDeliveryAddressTypes.Domestic, "DOM", Address.AddressType.ToString.ToUpperInvariant)
                Entry(Output, "ADR;" & Type, "", "", Address.Street, Address.City, Address.Region, Address.PostalCode, Address.Country)
            Next
            For Each Photo As vCardPhoto In Card.Photos
                Output.Write("PHOTO;ENCODING=BASE64;TYPE=" & Photo.ImageType & ":" & vbCrLf)
                Dim Base64 As String = Convert.ToBase64String(Photo.Data)
                For Start As Integer = 0 To Base64.Length - 1 Step 76
                    Output.Write(" " & Base64.Substring(Start, Math.Min(76, Base64.Length - Start)) & vbCrLf)
                Next
                Output.Write(vbCrLf)
            Next
            Output.Write("END:VCARD" & vbCrLf)
        End Sub

        ''' <summary>
        ''' Writes one entry, its parts joined by ";", unless every part is empty.
        ''' </summary>
        Private Shared Sub Entry(ByVal Output As IO.TextWriter, ByVal Name As String, ByVal ParamArray Parts As String())
            If Parts.All(Function(Part) String.IsNullOrEmpty(Part)) Then Return
            Dim Value As String = String.Join(";", Parts.Select(Function(Part) If(Part, "").Replace(";", "\;")))
            If Value.Any(Function(C) AscW(C) > 126 OrElse C = vbCr OrElse C = vbLf) Then
                Name &= ";CHARSET=UTF-8;ENCODING=QUOTED-PRINTABLE"
                Value = QuotedPrintable(Value)
            End If
            Output.Write(Name & ":" & Value & vbCrLf)
        End Sub

        ''' <summary>
        ''' UTF-8 in quoted-printable, with soft line breaks before a line grows past 76 characters.
        ''' </summary>
        Private Shared Function QuotedPrintable(ByVal Value As String) As String
            Dim Output As New Text.StringBuilder
            Dim Column As Integer = 0
            For Each Octet As Byte In Text.Encoding.UTF8.GetBytes(Value)
                Dim Piece As String = If(Octet >= 32 AndAlso Octet <= 126 AndAlso Octet <> 61, ChrW(Octet).ToString, "=" & Octet.ToString("X2"))
                If Column + Piece.Length > 73 Then
                    Output.Append("=" & vbCrLf)
                    Column = 0
                End If
                Output.Append(Piece)
                Column += Piece.Length
            Next
            Return Output.ToString
        End Function
    End Class

End Namespace
