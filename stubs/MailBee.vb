' Replacement for MailBee's MIME message (namespaces MailBee and MailBee.Mime), see README.md: the
' members that Engine calls, handing the MIME work on to MimeKit.

Namespace MailBee

    ''' <summary>
    ''' Keeps the licence key that the caller sets.
    ''' </summary>
    Public Class [Global]
        Public Shared LicenseKey As String
    End Class

End Namespace

Namespace MailBee.Mime

    Public Enum MailTransferEncoding
        None
        Base64
    End Enum

    Public Enum HeaderEncodingOptions
        Base64 = 1
    End Enum

    Public Class EmailAddress
        Public Email As String
        Public DisplayName As String
    End Class

    Public Class EmailAddressCollection
        Friend ReadOnly List As New MimeKit.InternetAddressList

        ''' <summary>
        ''' Adds the addresses of a list such as "Name &lt;a@b&gt;, c@d"; text that is no address
        ''' list is kept as one address.
        ''' </summary>
        Public Sub AddFromString(ByVal Addresses As String)
            Dim Parsed As MimeKit.InternetAddressList = Nothing
            If MimeKit.InternetAddressList.TryParse(Addresses, Parsed) Then
                List.AddRange(Parsed)
            Else
                List.Add(New MimeKit.MailboxAddress("", Addresses))
            End If
        End Sub
    End Class

    Public Class TextBodyPart
        Friend ContentType As String
        Public Text As String
    End Class

    Public Class TextBodyPartCollection
        Inherits List(Of TextBodyPart)

        ''' <summary>
        ''' Adds a text part of that content type, its parameters kept, and returns it.
        ''' </summary>
        Public Overloads Function Add(ByVal ContentType As String) As TextBodyPart
            Dim Part As New TextBodyPart With {.ContentType = ContentType}
            MyBase.Add(Part)
            Return Part
        End Function
    End Class

    Public Class AttachmentCollection
        Friend ReadOnly Parts As New MimeKit.AttachmentCollection

        ''' <summary>
        ''' Reads the file now and attaches it under the given name.
        ''' </summary>
        Public Sub Add(ByVal Filename As String, ByVal TargetFilename As String)
            Parts.Add(TargetFilename, IO.File.ReadAllBytes(Filename))
        End Sub
    End Class

    ''' <summary>
    ''' A message that SaveMessage writes with the headers and parts that were set: the plain body
    ''' and the added body parts as one part or multipart/alternative, inside multipart/mixed with
    ''' the attachments.
    ''' </summary>
    Public Class MailMessage
        Implements IDisposable

        Public Subject As String
        Public XMailer As String
        Public BodyPlainText As String
        Public [Date] As Date
        Public ReadOnly [To] As New EmailAddressCollection
        Public ReadOnly From As New EmailAddress
        Public ReadOnly BodyParts As New TextBodyPartCollection
        Public ReadOnly Attachments As New AttachmentCollection
        Public MailTransferEncodingPlain As MailTransferEncoding
        Public MailTransferEncodingHtml As MailTransferEncoding
        Private HeaderCharset As Text.Encoding
        Private MessageID As String

        ''' <summary>
        ''' From now on header text outside ASCII is written as Base64 encoded words in that
        ''' character set.
        ''' </summary>
        Public Sub EncodeAllHeaders(ByVal Charset As Text.Encoding, ByVal Options As HeaderEncodingOptions)
            HeaderCharset = Charset
        End Sub

        Public Sub SetUniqueMessageID(ByVal Domain As String)
            MessageID = If(Domain = "", MimeKit.Utils.MimeUtils.GenerateMessageId(), MimeKit.Utils.MimeUtils.GenerateMessageId(Domain))
        End Sub

        Public Sub SaveMessage(ByVal Filename As String)
            Dim Message As New MimeKit.MimeMessage
            If From.Email <> "" Then Message.From.Add(New MimeKit.MailboxAddress(From.DisplayName, From.Email)) Else Message.Headers.Remove(MimeKit.HeaderId.From)
            Message.To.AddRange(Me.To.List)
            If Subject IsNot Nothing Then Message.Subject = Subject
            If [Date] <> Nothing Then Message.Date = [Date]
            If XMailer IsNot Nothing Then Message.Headers.Add("X-Mailer", XMailer)
            If MessageID IsNot Nothing Then Message.MessageId = MessageID Else Message.Headers.Remove(MimeKit.HeaderId.MessageId)

            Dim Texts As New List(Of MimeKit.MimeEntity)
            If BodyPlainText IsNot Nothing Then Texts.Add(TextPart("text/plain", BodyPlainText))
            For Each Part As TextBodyPart In BodyParts
                Texts.Add(TextPart(Part.ContentType, Part.Text))
            Next
            Dim Body As MimeKit.MimeEntity = Texts.FirstOrDefault
            If Texts.Count > 1 Then
                Dim Alternative As New MimeKit.Multipart("alternative")
                Texts.ForEach(AddressOf Alternative.Add)
                Body = Alternative
            End If
            If Attachments.Parts.Count > 0 Then
                Dim Mixed As New MimeKit.Multipart("mixed") From {Body}
                For Each Part As MimeKit.MimeEntity In Attachments.Parts
                    Mixed.Add(Part)
                Next
                Body = Mixed
            End If
            Message.Body = Body

            If HeaderCharset IsNot Nothing Then
                For Each Item As MimeKit.Header In Message.Headers
                    Dim Value As String = Nothing
                    Select Case Item.Id
                        Case MimeKit.HeaderId.Subject
                            Value = EncodedWord(Subject)
                        Case MimeKit.HeaderId.From
                            Value = Mailboxes(Message.From)
                        Case MimeKit.HeaderId.To
                            Value = Mailboxes(Message.To)
                    End Select
                    If Value IsNot Nothing Then Item.SetRawValue(Text.Encoding.ASCII.GetBytes(" " & Value & vbCrLf))
                Next
            End If
            Dim Format As MimeKit.FormatOptions = MimeKit.FormatOptions.Default.Clone()
            Format.NewLineFormat = MimeKit.NewLineFormat.Dos
            Message.WriteTo(Format, Filename)
        End Sub

        ''' <summary>
        ''' A text part of that content type, encoded as MailTransferEncodingPlain or, for HTML,
        ''' MailTransferEncodingHtml says.
        ''' </summary>
        Private Function TextPart(ByVal ContentType As String, ByVal Content As String) As MimeKit.TextPart
            Dim Type As MimeKit.ContentType = MimeKit.ContentType.Parse(ContentType)
            Dim Part As New MimeKit.TextPart(Type.MediaSubtype)
            Part.SetText(Text.Encoding.UTF8, Content)
            For Each Parameter As MimeKit.Parameter In Type.Parameters
                Part.ContentType.Parameters(Parameter.Name) = Parameter.Value
            Next
            Dim Encoding As MailTransferEncoding = If(Part.IsHtml, MailTransferEncodingHtml, MailTransferEncodingPlain)
            Part.ContentTransferEncoding = If(Encoding = MailTransferEncoding.Base64, MimeKit.ContentEncoding.Base64, MimeKit.ContentEncoding.Default)
            Return Part
        End Function

        ''' <summary>
        ''' Text outside ASCII as a Base64 encoded word in the header character set.
        ''' </summary>
        Private Function EncodedWord(ByVal Value As String) As String
            If Value Is Nothing OrElse Not Value.Any(Function(C) AscW(C) > 127) Then Return Value
            Return "=?" & HeaderCharset.WebName & "?B?" & Convert.ToBase64String(HeaderCharset.GetBytes(Value)) & "?="
        End Function

        Private Function Mailboxes(ByVal List As MimeKit.InternetAddressList) As String
            Return String.Join(", ", List.Mailboxes.Select(Function(Box) If(Box.Name = EncodedWord(Box.Name), Box.ToString, EncodedWord(Box.Name) & " <" & Box.Address & ">")))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
