' Stand-in for Redemption (the RDO library that works on Outlook's MAPI session): a working
' replacement over MimeKit (MsgReader for .msg files), holding only the members the module calls.
' An RDO object over an Outlook MailItem shares that item's message, so both see the same mail.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum TxStoreKind
        skUnknown = 0
        skPstAnsi = 1
        skPstUnicode = 2
        skPrimaryExchangeMailbox = 3
        skDelegateExchangeMailbox = 4
        skPublicFolders = 5
    End Enum

    Public Enum rdoSaveAsType
        olTXT = 0
        olRTF = 1
        olTemplate = 2
        olMSG = 3
        olDoc = 4
        olHTML = 5
        olVCard = 6
        olVCal = 7
        olICal = 8
        olMSGUnicode = 9
        olMHTML = 10
        olMHTMLWithAddresses = 1031
    End Enum

    Public Enum rdoAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum rdoDefaultFolders
        olFolderDrafts = 16
    End Enum

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        ' Messages met through this process's sessions, by EntryID, for GetMessageFromID.
        Friend Shared ReadOnly Known As New Dictionary(Of String, MailItem)
        Private m_mapiObject As [NameSpace]

        ''' <summary>Outlook's MAPI session (Namespace.MAPIOBJECT) that this session works on.</summary>
        Public Property MAPIOBJECT As Object
            Get
                Return m_mapiObject
            End Get
            Set(ByVal value As Object)
                If Not TypeOf value Is [NameSpace] Then Throw New System.Runtime.InteropServices.COMException("MAPIOBJECT must be Outlook's Namespace.MAPIOBJECT")
                m_mapiObject = CType(value, [NameSpace])
            End Set
        End Property

        Private Sub CheckLoggedOn()
            ' Setting MAPIOBJECT is the only way to log on in this stub, whereas Redemption's
            ' RDOSession can also log on through its own Logon method.
            If m_mapiObject Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The RDO session is not logged on: set MAPIOBJECT first")
        End Sub

        ''' <summary>
        ''' The RDO object over an Outlook item. With encrypted True, a signed or encrypted message
        ''' comes back as an RDOEncryptedMessage.
        ''' </summary>
        Public Function GetRDOObjectFromOutlookObject(ByVal obj As Object, Optional ByVal encrypted As Boolean = False) As Object
            CheckLoggedOn()
            If obj Is Nothing Then Throw New System.ArgumentNullException("obj")
            If TypeOf obj Is MailItem Then
                Dim item As MailItem = CType(obj, MailItem)
                SyncLock Known
                    Known(item.EntryID) = item
                End SyncLock
                If encrypted AndAlso MailItem.MessageClassOf(item.Message).StartsWith("IPM.Note.SMIME") Then Return New RDOEncryptedMessage(Me, item)
                Return New RDOMail(Me, item)
            End If
            ' Other Outlook items (appointments, contacts, tasks, notes) carry only a subject here.
            Dim other As New MimeKit.MimeMessage()
            other.Subject = CStr(obj.Subject)
            other.Body = New MimeKit.TextPart("plain") With {.Text = ""}
            ' Items that are not mail come back as a plain RDOMail here, whereas Redemption
            ' returns the matching RDO type, such as an appointment, contact or task object.
            Return New RDOMail(Me, other, CStr(obj.MessageClass))
        End Function

        Public Function GetMessageFromID(ByVal id As String) As RDOMail
            CheckLoggedOn()
            SyncLock Known
                ' Only items that passed through GetRDOObjectFromOutlookObject in this process are
                ' found, and only until Cleanup, whereas Redemption opens any entry ID in the
                ' session's stores.
                If Known.ContainsKey(id) Then Return New RDOMail(Me, Known(id))
            End SyncLock
            Throw New System.Runtime.InteropServices.COMException("Error in IMAPISession.OpenEntry: MAPI_E_NOT_FOUND")
        End Function

        Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
            CheckLoggedOn()
            ' Only Drafts is available, and each call gives a new empty folder, whereas Redemption
            ' opens any default folder with its real contents.
            If folderType = rdoDefaultFolders.olFolderDrafts Then Return New RDOFolder()
            Throw New System.Runtime.InteropServices.COMException("Default folder " & CInt(folderType) & " is not available")
        End Function

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                CheckLoggedOn()
                Return New RDOAddressEntry(m_mapiObject.CurrentUser.Name)
            End Get
        End Property
    End Class

    ''' <summary>A message: either one shared with an Outlook MailItem or one of its own.</summary>
    Public Class RDOMail
        Private ReadOnly m_session As RDOSession
        Private ReadOnly m_item As MailItem
        Private m_message As MimeKit.MimeMessage
        Private ReadOnly m_messageClass As String

        Friend Sub New(ByVal session As RDOSession, ByVal item As MailItem)
            m_session = session
            m_item = item
        End Sub

        Friend Sub New(ByVal session As RDOSession, ByVal message As MimeKit.MimeMessage, Optional ByVal messageClass As String = Nothing)
            m_session = session
            m_message = message
            m_messageClass = messageClass
        End Sub

        Friend Property Message As MimeKit.MimeMessage
            Get
                If m_item IsNot Nothing Then Return m_item.Message
                Return m_message
            End Get
            Set(ByVal value As MimeKit.MimeMessage)
                If m_item IsNot Nothing Then m_item.Message = value Else m_message = value
            End Set
        End Property

        Friend ReadOnly Property Session As RDOSession
            Get
                Return m_session
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                If Message Is Nothing Then Return ""
                Return If(Message.Subject, "")
            End Get
        End Property

        Public ReadOnly Property Body As String
            Get
                Return MailItem.TextOf(Message)
            End Get
        End Property

        ''' <summary>1 plain, 2 HTML.</summary>
        Public ReadOnly Property BodyFormat As Integer
            Get
                Return CInt(MailItem.BodyFormatOf(Message))
            End Get
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                If m_messageClass IsNot Nothing Then Return m_messageClass
                Return MailItem.MessageClassOf(Message)
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return New RDOAttachments(Message)
            End Get
        End Property

        Public ReadOnly Property Store As RDOStore
            Get
                ' The store is always a plain RDOStore of kind primary Exchange mailbox, never the
                ' RDOExchangeMailboxStore subclass, whereas Redemption reports the store the
                ' message actually lives in.
                Return New RDOStore(TxStoreKind.skPrimaryExchangeMailbox)
            End Get
        End Property

        ''' <summary>A MAPI property by its schema name; only the security flags (0x6E010003) are known.</summary>
        Public ReadOnly Property Fields(ByVal name As String) As Object
            Get
                If name.ToLowerInvariant().EndsWith("/0x6e010003") Then Return MailItem.SecurityFlags(Message)
                ' Any other property name gives Nothing in this stub, whereas Redemption reads the
                ' named MAPI property from the message.
                Return Nothing
            End Get
        End Property

        ''' <summary>Reads a mail file into this message: 1024 EML, 3 MSG, 1025 TNEF.</summary>
        Public Sub Import(ByVal path As String, ByVal type As Integer)
            Select Case type
                Case 1024
                    Message = MimeKit.MimeMessage.Load(path)
                Case 3
                    Message = MailItem.ReadMsgFile(path)
                Case 1025
                    Dim tnef As New MimeKit.Tnef.TnefPart()
                    tnef.Content = New MimeKit.MimeContent(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(path)))
                    Message = tnef.ConvertToMessage()
                Case Else
                    Throw New System.Runtime.InteropServices.COMException("Import: format " & type & " is not supported")
            End Select
        End Sub

        ''' <summary>Writes the message as MHTML (with the header block) or as one HTML file.</summary>
        Public Sub SaveAs(ByVal path As String, ByVal type As rdoSaveAsType)
            If Message Is Nothing Then Throw New System.Runtime.InteropServices.COMException("SaveAs: the message is empty")
            Select Case type
                Case rdoSaveAsType.olMHTML, rdoSaveAsType.olMHTMLWithAddresses
                    Dim html As String = HtmlDocument(type = rdoSaveAsType.olMHTMLWithAddresses)
                    Dim related As New MimeKit.MultipartRelated()
                    Dim document As New MimeKit.TextPart("html") With {.Text = html}
                    document.ContentTransferEncoding = MimeKit.ContentEncoding.QuotedPrintable
                    related.Root = document
                    For Each part As MimeKit.MimePart In InlineImages(html)
                        Dim copy As New MimeKit.MimePart(part.ContentType)
                        copy.Content = part.Content
                        copy.ContentId = part.ContentId
                        copy.ContentTransferEncoding = MimeKit.ContentEncoding.Base64
                        related.Add(copy)
                    Next
                    Dim mht As New MimeKit.MimeMessage()
                    mht.Headers.Remove(MimeKit.HeaderId.From)
                    mht.Headers.Remove(MimeKit.HeaderId.MessageId)
                    mht.Subject = Subject
                    mht.Body = related
                    mht.WriteTo(path)
                Case rdoSaveAsType.olHTML
                    Dim html As String = HtmlDocument(True)
                    For Each part As MimeKit.MimePart In InlineImages(html)
                        Using bytes As New System.IO.MemoryStream()
                            part.Content.DecodeTo(bytes)
                            html = html.Replace("cid:" & part.ContentId, "data:" & part.ContentType.MimeType & ";base64," & System.Convert.ToBase64String(bytes.ToArray()))
                        End Using
                    Next
                    System.IO.File.WriteAllText(path, html, System.Text.Encoding.UTF8)
                Case rdoSaveAsType.olTXT
                    System.IO.File.WriteAllText(path, PlainText(), System.Text.Encoding.UTF8)
                Case Else
                    ' Only MHTML, HTML and text can be written here, and MSG, RTF, vCard and the
                    ' other formats throw, whereas Redemption writes them.
                    Throw New System.Runtime.InteropServices.COMException("SaveAs: format " & type.ToString() & " is not supported")
            End Select
        End Sub

        ''' <summary>Prints the header block and the body text on the default printer.</summary>
        Public Sub PrintOut()
            If Message Is Nothing Then Throw New System.Runtime.InteropServices.COMException("PrintOut: the message is empty")
            PrintSpool.Spool.Submit("Outlook: " & Subject, "", 1, True, "", PlainText())
        End Sub

        Private Function PlainText() As String
            Dim sb As New System.Text.StringBuilder
            For Each line As KeyValuePair(Of String, String) In HeaderBlock(True)
                sb.AppendLine(line.Key & " " & line.Value)
            Next
            sb.AppendLine()
            sb.Append(Body)
            Return sb.ToString()
        End Function

        ''' <summary>From, Sent, To, Cc (when there is one) and Subject, as Outlook prints them.</summary>
        Private Function HeaderBlock(ByVal withAddresses As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim lines As New List(Of KeyValuePair(Of String, String))
            lines.Add(New KeyValuePair(Of String, String)("From:", Names(Message.From, withAddresses)))
            Dim sent As String = ""
            If Message.Date <> System.DateTimeOffset.MinValue Then
                sent = Message.Date.LocalDateTime.ToString("dddd, MMMM d, yyyy h:mm tt", System.Globalization.CultureInfo.InvariantCulture)
            End If
            lines.Add(New KeyValuePair(Of String, String)("Sent:", sent))
            lines.Add(New KeyValuePair(Of String, String)("To:", Names(Message.To, withAddresses)))
            If Message.Cc.Count > 0 Then lines.Add(New KeyValuePair(Of String, String)("Cc:", Names(Message.Cc, withAddresses)))
            lines.Add(New KeyValuePair(Of String, String)("Subject:", Subject))
            Return lines
        End Function

        Private Shared Function Names(ByVal list As MimeKit.InternetAddressList, ByVal withAddresses As Boolean) As String
            Dim parts As New List(Of String)
            For Each mailbox As MimeKit.MailboxAddress In list.Mailboxes
                If String.IsNullOrEmpty(mailbox.Name) Then
                    parts.Add(mailbox.Address)
                ElseIf withAddresses AndAlso Not String.IsNullOrEmpty(mailbox.Address) Then
                    parts.Add(mailbox.Name & " <" & mailbox.Address & ">")
                Else
                    parts.Add(mailbox.Name)
                End If
            Next
            Return String.Join("; ", parts)
        End Function

        ''' <summary>
        ''' The HTML document: the header block, then the HTML body as is or the plain body in a pre
        ''' (its line breaks as br, so that a reader that folds white space keeps them).
        ''' </summary>
        Private Function HtmlDocument(ByVal withAddresses As Boolean) As String
            Dim header As New System.Text.StringBuilder("<div class=""rdo-header"">")
            For Each line As KeyValuePair(Of String, String) In HeaderBlock(withAddresses)
                header.Append("<b>" & line.Key & "</b> " & System.Net.WebUtility.HtmlEncode(line.Value) & "<br>" & vbCrLf)
            Next
            header.Append("</div><hr>" & vbCrLf)
            If Message.HtmlBody IsNot Nothing Then
                Dim html As String = Message.HtmlBody
                Dim bodyTag As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(html, "<body[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If bodyTag.Success Then Return html.Insert(bodyTag.Index + bodyTag.Length, vbCrLf & header.ToString())
                Return header.ToString() & html
            End If
            Return "<html><head><meta charset=""utf-8""><title>" & System.Net.WebUtility.HtmlEncode(Subject) & "</title></head><body>" & vbCrLf &
                header.ToString() & "<pre>" & System.Net.WebUtility.HtmlEncode(Body).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>") & "</pre>" & vbCrLf & "</body></html>"
        End Function

        ''' <summary>The parts with a Content-Id that the HTML refers to (cid:).</summary>
        Private Function InlineImages(ByVal html As String) As List(Of MimeKit.MimePart)
            Dim list As New List(Of MimeKit.MimePart)
            For Each entity As MimeKit.MimeEntity In Message.BodyParts
                If TypeOf entity Is MimeKit.MimePart AndAlso Not String.IsNullOrEmpty(entity.ContentId) AndAlso
                   html.IndexOf("cid:" & entity.ContentId, System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    list.Add(CType(entity, MimeKit.MimePart))
                End If
            Next
            Return list
        End Function
    End Class

    ''' <summary>A signed or encrypted message, as GetRDOObjectFromOutlookObject gives it with encrypted True.</summary>
    Public Class RDOEncryptedMessage
        Inherits RDOMail

        Friend Sub New(ByVal session As RDOSession, ByVal item As MailItem)
            MyBase.New(session, item)
        End Sub

        ''' <summary>
        ''' The message inside: a multipart/signed message's first part, or the content encapsulated
        ''' in S/MIME signed-data. Enveloped (encrypted) data needs a private key, which there is not.
        ''' </summary>
        Public Function GetDecryptedMessage() As RDOMail
            Dim content As MimeKit.MimeEntity
            If TypeOf Message.Body Is MimeKit.Cryptography.MultipartSigned Then
                content = CType(Message.Body, MimeKit.Cryptography.MultipartSigned)(0)
            ElseIf TypeOf Message.Body Is MimeKit.Cryptography.ApplicationPkcs7Mime AndAlso
                   CType(Message.Body, MimeKit.Cryptography.ApplicationPkcs7Mime).SecureMimeType = MimeKit.Cryptography.SecureMimeType.SignedData Then
                content = Nothing
                Using context As New MimeKit.Cryptography.TemporarySecureMimeContext()
                    CType(Message.Body, MimeKit.Cryptography.ApplicationPkcs7Mime).Verify(context, content)
                End Using
            Else
                ' Encrypted (enveloped) content always throws in this stub, whereas Redemption
                ' decrypts it when a certificate with the matching private key is installed.
                Throw New System.Runtime.InteropServices.COMException("The message cannot be decrypted: no certificate with a private key for it is available")
            End If
            Dim headers As New List(Of MimeKit.Header)
            For Each h As MimeKit.Header In Message.Headers
                If Not h.Field.StartsWith("Content-", System.StringComparison.OrdinalIgnoreCase) Then headers.Add(h.Clone())
            Next
            Dim inner As New MimeKit.MimeMessage(headers)
            inner.Body = content
            Return New RDOMail(Session, inner)
        End Function
    End Class

    Public Class RDOAttachments
        Private ReadOnly m_list As New List(Of RDOAttachment)

        Friend Sub New(ByVal message As MimeKit.MimeMessage)
            For Each entity As MimeKit.MimeEntity In MailItem.AttachmentEntities(message)
                m_list.Add(New RDOAttachment(entity))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As RDOAttachment
            Return m_list(index - 1)
        End Function
    End Class

    Public Class RDOAttachment
        Private ReadOnly m_entity As MimeKit.MimeEntity

        Friend Sub New(ByVal entity As MimeKit.MimeEntity)
            m_entity = entity
        End Sub

        ''' <summary>olEmbeddeditem for an attached message, olOLE for an OLE object, else olByValue.</summary>
        Public ReadOnly Property Type As rdoAttachmentType
            Get
                If TypeOf m_entity Is MimeKit.MessagePart Then Return rdoAttachmentType.olEmbeddeditem
                If m_entity.ContentType.IsMimeType("application", "x-oleobject") Then Return rdoAttachmentType.olOLE
                Return rdoAttachmentType.olByValue
            End Get
        End Property

        ''' <summary>The file name; an attached message's name ends in .eml (its subject when it has none).</summary>
        Public ReadOnly Property FileName As String
            Get
                Dim name As String = Nothing
                If TypeOf m_entity Is MimeKit.MimePart Then name = CType(m_entity, MimeKit.MimePart).FileName
                If name Is Nothing AndAlso m_entity.ContentDisposition IsNot Nothing Then name = m_entity.ContentDisposition.FileName
                If TypeOf m_entity Is MimeKit.MessagePart Then
                    If String.IsNullOrEmpty(name) Then
                        Dim inner As MimeKit.MimeMessage = CType(m_entity, MimeKit.MessagePart).Message
                        name = If(inner IsNot Nothing AndAlso Not String.IsNullOrEmpty(inner.Subject), inner.Subject, "message")
                        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
                            name = name.Replace(c, "_"c)
                        Next
                    End If
                    If Not name.EndsWith(".eml", System.StringComparison.OrdinalIgnoreCase) Then name = System.IO.Path.GetFileNameWithoutExtension(name) & ".eml"
                End If
                Return If(name, "")
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                If FileName <> "" Then Return FileName
                Dim extension As String = Nothing
                MimeKit.MimeTypes.TryGetExtension(m_entity.ContentType.MimeType, extension)
                Return "Untitled attachment" & extension
            End Get
        End Property

        ''' <summary>True for inline parts (a Content-Id and no attachment disposition), e.g. images of the HTML body.</summary>
        Public ReadOnly Property Hidden As Boolean
            Get
                Return Not String.IsNullOrEmpty(m_entity.ContentId) AndAlso Not m_entity.IsAttachment
            End Get
        End Property

        ''' <summary>Writes the decoded content; an attached message is written as .eml.</summary>
        Public Sub SaveAsFile(ByVal path As String)
            If TypeOf m_entity Is MimeKit.MessagePart Then
                CType(m_entity, MimeKit.MessagePart).Message.WriteTo(path)
                Return
            End If
            Using output As System.IO.Stream = System.IO.File.Create(path)
                CType(m_entity, MimeKit.MimePart).Content.DecodeTo(output)
            End Using
        End Sub
    End Class

    Public Class RDOFolder
        Public ReadOnly Property Items As RDOItems = New RDOItems()
    End Class

    Public Class RDOItems
        ''' <summary>
        ''' Nothing ever fills this list, so a folder's Items is always empty here, unlike
        ''' Redemption, whose folder Items holds the folder's messages.
        ''' </summary>
        Private ReadOnly m_list As New List(Of RDOMail)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As RDOMail
            Return m_list(index - 1)
        End Function
    End Class

    Public Class RDOStore
        Friend Sub New(ByVal kind As TxStoreKind)
            StoreKind = kind
        End Sub

        Public ReadOnly Property StoreKind As TxStoreKind
    End Class

    Public Class RDOExchangeMailboxStore
        Inherits RDOStore

        Friend Sub New(ByVal kind As TxStoreKind, ByVal owner As RDOAddressEntry)
            MyBase.New(kind)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Owner As RDOAddressEntry
    End Class

    Public Class RDOAddressEntry
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>Releases what the sessions held: the messages remembered for GetMessageFromID.</summary>
        Public Sub Cleanup()
            SyncLock RDOSession.Known
                RDOSession.Known.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace
