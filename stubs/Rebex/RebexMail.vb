' Replacement for the Rebex.Mail library (a paid licence key is needed for it), not its code: only the
' members CMessageProcessor calls, under the same names. The work is done by MimeKit (MIME, S/MIME),
' MsgReader (reading .msg) and MsgKit (writing .msg).
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports MimeKit
Imports MimeKit.Cryptography

Namespace Mail

    Public Enum MailFormat
        Mime
        OutlookMsg
    End Enum

    ''' <summary>
    ''' One mail message, held as a MimeKit message. Load reads MIME (.eml, .mht) or Outlook .msg files.
    ''' </summary>
    Public Class MailMessage
        Friend m_Message As New MimeMessage()

        Public Sub Load(ByVal sFile As String)
            Dim aHead(7) As Byte
            Using oStream As FileStream = File.OpenRead(sFile)
                oStream.Read(aHead, 0, 8)
            End Using
            ' An Outlook .msg is a compound file: it starts with D0 CF 11 E0 A1 B1 1A E1.
            If BitConverter.ToUInt64(aHead, 0) = &HE11AB1A1E011CFD0UL Then
                m_Message = FromMsg(sFile)
            Else
                m_Message = MimeMessage.Load(sFile)
            End If
        End Sub

        Private Shared Function FromMsg(ByVal sFile As String) As MimeMessage
            Dim oMessage As New MimeMessage()
            Using oMsg As New MsgReader.Outlook.Storage.Message(sFile, FileAccess.Read)
                If oMsg.Sender IsNot Nothing AndAlso Not String.IsNullOrEmpty(oMsg.Sender.Email) Then oMessage.From.Add(New MailboxAddress(oMsg.Sender.DisplayName, oMsg.Sender.Email))
                For Each oRecipient As MsgReader.Outlook.Storage.Recipient In oMsg.Recipients
                    Dim oAddress As New MailboxAddress(oRecipient.DisplayName, oRecipient.Email)
                    Select Case oRecipient.Type
                        Case MsgReader.Outlook.RecipientType.Cc
                            oMessage.Cc.Add(oAddress)
                        Case MsgReader.Outlook.RecipientType.Bcc
                            oMessage.Bcc.Add(oAddress)
                        Case Else
                            oMessage.To.Add(oAddress)
                    End Select
                Next
                oMessage.Subject = oMsg.Subject
                If oMsg.SentOn.HasValue Then oMessage.Date = oMsg.SentOn.Value
                Dim oBody As New BodyBuilder With {.TextBody = oMsg.BodyText, .HtmlBody = oMsg.BodyHtml}
                For Each oItem As Object In oMsg.Attachments
                    If TypeOf oItem Is MsgReader.Outlook.Storage.Attachment Then
                        oBody.Attachments.Add(oItem.FileName, CType(oItem.Data, Byte()))
                    ElseIf TypeOf oItem Is MsgReader.Outlook.Storage.Message Then
                        Using oEmbedded As New MemoryStream()
                            oItem.Save(oEmbedded)
                            oBody.Attachments.Add(oItem.FileName, oEmbedded.ToArray())
                        End Using
                    End If
                Next
                oMessage.Body = oBody.ToMessageBody()
            End Using
            Return oMessage
        End Function

        ''' <summary>
        ''' Saves in MIME format (an .mht is a MIME message).
        ''' </summary>
        Public Sub Save(ByVal sFile As String)
            Save(sFile, MailFormat.Mime)
        End Sub

        Public Sub Save(ByVal sFile As String, ByVal nFormat As MailFormat)
            If nFormat = MailFormat.Mime Then
                m_Message.WriteTo(sFile)
                Return
            End If
            Using oMime As New MemoryStream(), oMsg As FileStream = File.Create(sFile)
                m_Message.WriteTo(oMime)
                oMime.Position = 0
                MsgKit.Converter.ConvertEmlToMsg(oMime, oMsg)
            End Using
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return m_Message.Subject
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the message has no Date header.
        ''' </summary>
        Public ReadOnly Property [Date] As Mime.Headers.MailDateTime
            Get
                If Not m_Message.Headers.Contains(HeaderId.Date) Then Return Nothing
                Return New Mime.Headers.MailDateTime(m_Message.Date)
            End Get
        End Property

        ''' <summary>
        ''' Each read gives a new copy of the addresses with no way to add to them, unlike Rebex,
        ''' whose address collections belong to the message and can be changed; the same holds for
        ''' To, CC and Bcc below.
        ''' </summary>
        Public ReadOnly Property From As Mime.Headers.MailAddressCollection
            Get
                Return New Mime.Headers.MailAddressCollection(m_Message.From)
            End Get
        End Property

        Public ReadOnly Property [To] As Mime.Headers.MailAddressCollection
            Get
                Return New Mime.Headers.MailAddressCollection(m_Message.To)
            End Get
        End Property

        Public ReadOnly Property CC As Mime.Headers.MailAddressCollection
            Get
                Return New Mime.Headers.MailAddressCollection(m_Message.Cc)
            End Get
        End Property

        Public ReadOnly Property Bcc As Mime.Headers.MailAddressCollection
            Get
                Return New Mime.Headers.MailAddressCollection(m_Message.Bcc)
            End Get
        End Property

        Public ReadOnly Property Headers As Mime.Headers.MimeHeaderCollection
            Get
                Return New Mime.Headers.MimeHeaderCollection(m_Message.Headers)
            End Get
        End Property

        ''' <summary>
        ''' Each read builds a new list from the message's current attachments, whereas Rebex
        ''' returns the message's own collection. A RemoveAt made through one list is therefore not
        ''' seen by a list read before it.
        ''' </summary>
        Public ReadOnly Property Attachments As AttachmentCollection
            Get
                Return New AttachmentCollection(Me)
            End Get
        End Property

        ''' <summary>
        ''' As with Attachments, each read is a new snapshot of the body views, not the message's
        ''' own collection as in Rebex.
        ''' </summary>
        Public ReadOnly Property AlternateViews As AlternateViewCollection
            Get
                Return New AlternateViewCollection(Me)
            End Get
        End Property

        ''' <summary>
        ''' The message's body views: its text parts that are not attachments.
        ''' </summary>
        Friend Function Views() As List(Of TextPart)
            Return m_Message.BodyParts.OfType(Of TextPart)().Where(Function(p) Not p.IsAttachment).ToList()
        End Function

        Public ReadOnly Property HasBodyText As Boolean
            Get
                Return m_Message.TextBody IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasBodyHtml As Boolean
            Get
                Return m_Message.HtmlBody IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BodyText As String
            Get
                Return If(m_Message.TextBody, "")
            End Get
        End Property

        ''' <summary>
        ''' Setting it replaces the HTML view's text, or adds an HTML view beside the text view.
        ''' </summary>
        Public Property BodyHtml As String
            Get
                Return If(m_Message.HtmlBody, "")
            End Get
            Set(ByVal sHtml As String)
                Dim oHtml As TextPart = Views().FirstOrDefault(Function(p) p.IsHtml)
                If oHtml IsNot Nothing Then
                    oHtml.Text = sHtml
                    Return
                End If
                oHtml = New TextPart("html") With {.Text = sHtml}
                Dim oText As TextPart = Views().FirstOrDefault()
                If oText Is Nothing Then
                    If TypeOf m_Message.Body Is Multipart Then
                        CType(m_Message.Body, Multipart).Insert(0, oHtml)
                    ElseIf m_Message.Body Is Nothing Then
                        m_Message.Body = oHtml
                    Else
                        m_Message.Body = New Multipart("mixed") From {oHtml, m_Message.Body}
                    End If
                    Return
                End If
                Dim oParent As Multipart = ParentOf(oText)
                If oParent IsNot Nothing AndAlso oParent.ContentType.IsMimeType("multipart", "alternative") Then
                    oParent.Add(oHtml)
                Else
                    Replace(oText, New MultipartAlternative() From {oText, oHtml})
                End If
            End Set
        End Property

        Friend Function ParentOf(ByVal oEntity As MimeEntity) As Multipart
            Using oIter As New MimeIterator(m_Message)
                While oIter.MoveNext()
                    If oIter.Current Is oEntity Then Return TryCast(oIter.Parent, Multipart)
                End While
            End Using
            Return Nothing
        End Function

        Friend Sub Replace(ByVal oEntity As MimeEntity, ByVal oNew As MimeEntity)
            Dim oParent As Multipart = ParentOf(oEntity)
            If oParent Is Nothing Then
                m_Message.Body = oNew
            Else
                oParent(oParent.IndexOf(oEntity)) = oNew
            End If
        End Sub

        Friend Sub Remove(ByVal oEntity As MimeEntity)
            Dim oParent As Multipart = ParentOf(oEntity)
            If oParent Is Nothing Then
                m_Message.Body = Nothing
            Else
                oParent.Remove(oEntity)
            End If
        End Sub

        Public ReadOnly Property IsSigned As Boolean
            Get
                If TypeOf m_Message.Body Is MultipartSigned Then Return True
                Dim oPkcs7 As ApplicationPkcs7Mime = TryCast(m_Message.Body, ApplicationPkcs7Mime)
                Return oPkcs7 IsNot Nothing AndAlso oPkcs7.SecureMimeType = SecureMimeType.SignedData
            End Get
        End Property

        ''' <summary>
        ''' Keeps the signed content as the message body.
        ''' </summary>
        Public Sub RemoveSignature()
            If TypeOf m_Message.Body Is MultipartSigned Then
                m_Message.Body = CType(m_Message.Body, MultipartSigned)(0)
            ElseIf IsSigned Then
                Dim oContent As MimeEntity = Nothing
                Using oContext As New TemporarySecureMimeContext()
                    CType(m_Message.Body, ApplicationPkcs7Mime).Verify(oContext, oContent)
                End Using
                m_Message.Body = oContent
            End If
        End Sub

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Dim oPkcs7 As ApplicationPkcs7Mime = TryCast(m_Message.Body, ApplicationPkcs7Mime)
                Return oPkcs7 IsNot Nothing AndAlso oPkcs7.SecureMimeType = SecureMimeType.EnvelopedData
            End Get
        End Property

        ''' <summary>
        ''' True when a certificate with a private key in the current user's personal store decrypts it.
        ''' </summary>
        Public ReadOnly Property CanDecrypt As Boolean
            Get
                Return IsEncrypted AndAlso Decrypted() IsNot Nothing
            End Get
        End Property

        Public Sub Decrypt()
            Dim oContent As MimeEntity = Decrypted()
            If oContent Is Nothing Then Throw New InvalidOperationException("No certificate to decrypt the message with.")
            m_Message.Body = oContent
        End Sub

        Private Function Decrypted() As MimeEntity
            Try
                Using oContext As New TemporarySecureMimeContext(), oStore As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                    oStore.Open(OpenFlags.ReadOnly)
                    For Each oCert As X509Certificate2 In oStore.Certificates
                        If oCert.HasPrivateKey Then oContext.Import(oCert)
                    Next
                    Return CType(m_Message.Body, ApplicationPkcs7Mime).Decrypt(oContext)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    Public Class Attachment
        Friend m_Entity As MimeEntity

        Friend Sub New(ByVal oEntity As MimeEntity)
            m_Entity = oEntity
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Dim sName As String = If(m_Entity.ContentDisposition?.FileName, m_Entity.ContentType.Name)
                If String.IsNullOrEmpty(sName) AndAlso TypeOf m_Entity Is MessagePart Then sName = CType(m_Entity, MessagePart).Message.Subject & ".eml"
                Return If(String.IsNullOrEmpty(sName), "attachment", sName)
            End Get
        End Property

        ''' <summary>
        ''' Writes the attachment's decoded content.
        ''' </summary>
        Public Sub Save(ByVal sFile As String)
            Using oStream As FileStream = File.Create(sFile)
                If TypeOf m_Entity Is MessagePart Then
                    CType(m_Entity, MessagePart).Message.WriteTo(oStream)
                Else
                    CType(m_Entity, MimePart).Content.DecodeTo(oStream)
                End If
            End Using
        End Sub
    End Class

    Public Class AttachmentCollection
        Implements IEnumerable(Of Attachment)
        Private m_Mail As MailMessage
        Private m_aItems As List(Of Attachment)

        Friend Sub New(ByVal oMail As MailMessage)
            m_Mail = oMail
            m_aItems = oMail.m_Message.Attachments.Select(Function(e) New Attachment(e)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_aItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As Attachment
            Get
                Return m_aItems(i)
            End Get
        End Property

        Public Sub RemoveAt(ByVal i As Integer)
            m_Mail.Remove(m_aItems(i).m_Entity)
            m_aItems.RemoveAt(i)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Attachment) Implements IEnumerable(Of Attachment).GetEnumerator
            Return m_aItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class AlternateView
        Friend m_Part As TextPart

        Friend Sub New(ByVal oPart As TextPart)
            m_Part = oPart
        End Sub

        Public ReadOnly Property ContentType As Mime.Headers.ContentType
            Get
                Return New Mime.Headers.ContentType(m_Part.ContentType.MimeType)
            End Get
        End Property
    End Class

    Public Class AlternateViewCollection
        Private m_Mail As MailMessage
        Private m_aItems As List(Of TextPart)

        Friend Sub New(ByVal oMail As MailMessage)
            m_Mail = oMail
            m_aItems = oMail.Views()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_aItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As AlternateView
            Get
                Return New AlternateView(m_aItems(i))
            End Get
        End Property

        Public Sub RemoveAt(ByVal i As Integer)
            m_Mail.Remove(m_aItems(i))
            m_aItems.RemoveAt(i)
        End Sub
    End Class

End Namespace

Namespace Mime.Headers

    Public Class ContentType
        Public ReadOnly MediaType As String

        Friend Sub New(ByVal sMediaType As String)
            MediaType = sMediaType.ToLowerInvariant()
        End Sub
    End Class

    Public Class MailDateTime
        Private m_Date As DateTimeOffset

        Friend Sub New(ByVal oDate As DateTimeOffset)
            m_Date = oDate
        End Sub

        Public ReadOnly Property LocalTime As DateTime
            Get
                Return m_Date.LocalDateTime
            End Get
        End Property
    End Class

    Public Class MailAddress
        Private m_Address As InternetAddress

        Friend Sub New(ByVal oAddress As InternetAddress)
            m_Address = oAddress
        End Sub

        Public Overrides Function ToString() As String
            Return m_Address.ToString()
        End Function
    End Class

    Public Class MailAddressCollection
        Private m_aItems As List(Of InternetAddress)

        Friend Sub New(ByVal oList As InternetAddressList)
            m_aItems = oList.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_aItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As MailAddress
            Get
                Return New MailAddress(m_aItems(i))
            End Get
        End Property
    End Class

    Public Class MimeHeaderCollection
        Private m_List As HeaderList

        Friend Sub New(ByVal oList As HeaderList)
            m_List = oList
        End Sub

        Public Sub Clear()
            m_List.Clear()
        End Sub
    End Class

End Namespace
