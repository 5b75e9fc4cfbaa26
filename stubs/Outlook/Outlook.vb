' Stand-in for Microsoft.Office.Interop.Outlook (Outlook's object model), as the module and the
' host example use it. Mail items are backed by .eml/.msg files read with MimeKit and MsgReader.
' Members marked HOST exist only so that the host example can build its world.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("StandIn.Redemption")>

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olJournalItem = 4
        olNoteItem = 5
        olPostItem = 6
        olDistributionListItem = 7
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Class Application
        Private m_namespace As [NameSpace]

        ''' <summary>HOST: what ActiveExplorer returns.</summary>
        Public Property Explorer As Explorer
        ''' <summary>HOST: what ActiveInspector returns; Nothing when no inspector is open.</summary>
        Public Property Inspector As Inspector

        Public Sub New()
            m_namespace = New [NameSpace]()
        End Sub

        Public ReadOnly Property Version As String
            Get
                Return "16.0.0.0"
            End Get
        End Property

        Public Function ActiveExplorer() As Explorer
            Return Explorer
        End Function

        Public Function ActiveInspector() As Inspector
            Return Inspector
        End Function

        Public Function ActiveWindow() As Object
            If Inspector IsNot Nothing Then Return Inspector
            Return Explorer
        End Function

        ''' <summary>
        ''' The type argument is ignored, and the same NameSpace comes back for any string, whereas
        ''' Outlook supports only "MAPI" here.
        ''' </summary>
        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return m_namespace
        End Function

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return m_namespace
            End Get
        End Property

        ''' <summary>
        ''' Only mail items can be created in this stub; Outlook's CreateItem also creates
        ''' appointments, contacts, tasks, notes and the other OlItemType kinds.
        ''' </summary>
        Public Function CreateItem(ByVal type As OlItemType) As Object
            If type = OlItemType.olMailItem Then Return New MailItem()
            Throw New System.NotSupportedException("CreateItem: item type " & type.ToString() & " is not available")
        End Function

        Public ReadOnly Property LanguageSettings As LanguageSettings = New LanguageSettings()
    End Class

    Public Class LanguageSettings
        ''' <summary>
        ''' The id is ignored, and 1033 comes back for every setting, whereas Outlook returns the
        ''' language configured for the requested setting.
        ''' </summary>
        Public Function LanguageID(ByVal id As Microsoft.Office.Core.MsoAppLanguageID) As Integer
            Return 1033
        End Function
    End Class

    Public Class [NameSpace]
        ''' <summary>HOST: the name of the user Outlook runs for.</summary>
        Public Property CurrentUserName As String = System.Environment.UserName

        ''' <summary>The MAPI session as an object that RDOSession.MAPIOBJECT takes: this NameSpace.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                ' MAPIOBJECT is this NameSpace itself in this stub, whereas Outlook hands out its
                ' underlying MAPI session object.
                Return Me
            End Get
        End Property

        Public ReadOnly Property CurrentUser As Recipient
            Get
                Return New Recipient(CurrentUserName)
            End Get
        End Property
    End Class

    Public Class Recipient
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Class Explorer
        Public Sub New(ByVal folder As MAPIFolder)
            CurrentFolder = folder
        End Sub

        Public Property CurrentFolder As MAPIFolder
        Public ReadOnly Property Selection As Selection = New Selection()
    End Class

    ''' <summary>The explorer's selected items: Count and a 1-based Item, as Items has.</summary>
    Public Class Selection
        Inherits Items

        ''' <summary>HOST</summary>
        Public Sub Clear()
            m_items.Clear()
        End Sub
    End Class

    Public Class Inspector
        Public Sub New(ByVal item As Object)
            CurrentItem = item
        End Sub

        Public ReadOnly Property CurrentItem As Object
    End Class

    Public Class MAPIFolder
        Public Sub New(ByVal name As String, ByVal defaultItemType As OlItemType)
            Me.Name = name
            Me.DefaultItemType = defaultItemType
            EntryID = System.Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DefaultItemType As OlItemType
        Public ReadOnly Property Items As Items = New Items()
        Public ReadOnly Property EntryID As String

        ''' <summary>HOST: a mail folder with a MailItem for every .eml and .msg file in the directory, by file name.</summary>
        Public Shared Function FromDirectory(ByVal path As String, ByVal name As String) As MAPIFolder
            Dim folder As New MAPIFolder(name, OlItemType.olMailItem)
            Dim files As New System.Collections.Generic.List(Of String)
            For Each f As String In System.IO.Directory.GetFiles(path)
                Dim ext As String = System.IO.Path.GetExtension(f).ToLowerInvariant()
                If ext = ".eml" OrElse ext = ".msg" Then files.Add(f)
            Next
            files.Sort(Function(a, b) String.Compare(System.IO.Path.GetFileName(a), System.IO.Path.GetFileName(b), System.StringComparison.OrdinalIgnoreCase))
            For Each f As String In files
                folder.Items.Add(New MailItem(f))
            Next
            Return folder
        End Function
    End Class

    Public Class Items
        Protected ReadOnly m_items As New System.Collections.Generic.List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Object
            ' Only a 1-based integer index is taken here, whereas Outlook's Items.Item also
            ' accepts a string matched against the item's default property.
            Return m_items(index - 1)
        End Function

        ''' <summary>HOST</summary>
        Public Sub Add(ByVal item As Object)
            m_items.Add(item)
        End Sub
    End Class

    Public Class PropertyAccessor
        Private ReadOnly m_item As MailItem

        Friend Sub New(ByVal item As MailItem)
            m_item = item
        End Sub

        ''' <summary>Only the security flags (PR_SECURITY_FLAGS, 0x6E010003) are known: 1 encrypted, 2 signed.</summary>
        Public Function GetProperty(ByVal schemaName As String) As Object
            If schemaName.ToLowerInvariant().EndsWith("/0x6e010003") Then Return MailItem.SecurityFlags(m_item.Message)
            ' Only the security-flags tag is answered in this stub, whereas Outlook's
            ' PropertyAccessor reads any MAPI property the item has.
            Throw New System.Runtime.InteropServices.COMException("The property """ & schemaName & """ is unknown or cannot be found.")
        End Function
    End Class

    ''' <summary>One attachment of a mail item (the module only counts them).</summary>
    Public Class Attachment
        ''' <summary>
        ''' This Attachment exposes no members, unlike Outlook's Attachment with FileName,
        ''' SaveAsFile and the rest.
        ''' </summary>
        Private ReadOnly m_entity As MimeKit.MimeEntity

        Friend Sub New(ByVal entity As MimeKit.MimeEntity)
            m_entity = entity
        End Sub
    End Class

    Public Class Attachments
        Private ReadOnly m_list As New System.Collections.Generic.List(Of Attachment)

        Friend Sub New(ByVal message As MimeKit.MimeMessage)
            For Each entity As MimeKit.MimeEntity In MailItem.AttachmentEntities(message)
                m_list.Add(New Attachment(entity))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Attachment
            Return m_list(index - 1)
        End Function
    End Class

    Public Class MailItem
        ''' <summary>An empty mail item, as CreateItem(olMailItem) gives.</summary>
        Public Sub New()
            ' Every construction draws a fresh random EntryID, even for an unsaved item, whereas
            ' Outlook gives a new item its EntryID only once it is saved.
            EntryID = System.Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Sub

        ''' <summary>A mail item backed by a .eml or .msg file.</summary>
        Public Sub New(ByVal path As String)
            Me.New()
            FilePath = path
            Message = ReadMessage(path)
            UnRead = True
            Saved = True
        End Sub

        ''' <summary>HOST and Redemption: the mail file behind the item, if any.</summary>
        Public Property FilePath As String
        ''' <summary>HOST and Redemption: the message; Nothing for an empty item.</summary>
        Public Property Message As MimeKit.MimeMessage

        Public ReadOnly Property EntryID As String
        Public ReadOnly Property Saved As Boolean
        Private m_unRead As Boolean

        ''' <summary>A change to it leaves the item unsaved until Save.</summary>
        Public Property UnRead As Boolean
            Get
                Return m_unRead
            End Get
            Set(ByVal value As Boolean)
                If value <> m_unRead Then _Saved = False
                m_unRead = value
            End Set
        End Property

        Public ReadOnly Property Subject As String
            Get
                If Message Is Nothing Then Return ""
                Return If(Message.Subject, "")
            End Get
        End Property

        Public ReadOnly Property Body As String
            Get
                Return TextOf(Message)
            End Get
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                Return MessageClassOf(Message)
            End Get
        End Property

        Public ReadOnly Property BodyFormat As OlBodyFormat
            Get
                ' Only plain or HTML is reported here, never olFormatRichText, which Outlook gives
                ' for rich-text messages.
                Return BodyFormatOf(Message)
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor(Me)
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return New Attachments(Message)
            End Get
        End Property

        ''' <summary>Keeps the item's state (here: in memory); the item counts as saved.</summary>
        Public Sub Save()
            ' Save only sets Saved in memory, and nothing is written to the mail file, whereas
            ' Outlook writes the item to its store.
            _Saved = True
        End Sub

        ''' <summary>Reads a mail file: .msg through MsgReader, anything else as MIME through MimeKit.</summary>
        Public Shared Function ReadMessage(ByVal path As String) As MimeKit.MimeMessage
            If System.IO.Path.GetExtension(path).ToLowerInvariant() = ".msg" Then Return ReadMsgFile(path)
            Return MimeKit.MimeMessage.Load(path)
        End Function

        ''' <summary>Reads an Outlook .msg file through MsgReader into a MIME message.</summary>
        Friend Shared Function ReadMsgFile(ByVal path As String) As MimeKit.MimeMessage
            Using stream As System.IO.Stream = System.IO.File.OpenRead(path)
                Using msg As New MsgReader.Outlook.Storage.Message(stream)
                    Return FromMsg(msg)
                End Using
            End Using
        End Function

        Private Shared Function FromMsg(ByVal msg As MsgReader.Outlook.Storage.Message) As MimeKit.MimeMessage
            Dim message As New MimeKit.MimeMessage()
            message.Subject = If(msg.Subject, "")
            If msg.Sender IsNot Nothing AndAlso Not String.IsNullOrEmpty(msg.Sender.Email) Then
                message.From.Add(New MimeKit.MailboxAddress(msg.Sender.DisplayName, msg.Sender.Email))
            ElseIf msg.Sender IsNot Nothing AndAlso Not String.IsNullOrEmpty(msg.Sender.DisplayName) Then
                message.From.Add(New MimeKit.MailboxAddress(msg.Sender.DisplayName, ""))
            End If
            For Each r As MsgReader.Outlook.Storage.Recipient In msg.Recipients
                Dim address As New MimeKit.MailboxAddress(r.DisplayName, If(r.Email, ""))
                If r.Type.HasValue AndAlso r.Type.Value = MsgReader.Outlook.RecipientType.Cc Then
                    message.Cc.Add(address)
                ElseIf r.Type.HasValue AndAlso r.Type.Value = MsgReader.Outlook.RecipientType.Bcc Then
                    message.Bcc.Add(address)
                Else
                    message.To.Add(address)
                End If
            Next
            If msg.SentOn.HasValue Then message.Date = msg.SentOn.Value
            Dim builder As New MimeKit.BodyBuilder()
            builder.TextBody = msg.BodyText
            builder.HtmlBody = msg.BodyHtml
            For Each a As Object In msg.Attachments
                If TypeOf a Is MsgReader.Outlook.Storage.Attachment Then
                    Dim att As MsgReader.Outlook.Storage.Attachment = CType(a, MsgReader.Outlook.Storage.Attachment)
                    Dim part As MimeKit.MimeEntity = builder.Attachments.Add(If(att.FileName, "attachment"), att.Data)
                    If att.IsInline AndAlso Not String.IsNullOrEmpty(att.ContentId) Then
                        part.ContentId = att.ContentId
                        part.ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Inline)
                        CType(part, MimeKit.MimePart).FileName = att.FileName
                    End If
                ElseIf TypeOf a Is MsgReader.Outlook.Storage.Message Then
                    Dim inner As MsgReader.Outlook.Storage.Message = CType(a, MsgReader.Outlook.Storage.Message)
                    Dim part As New MimeKit.MessagePart("rfc822")
                    part.Message = FromMsg(inner)
                    part.ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment)
                    part.ContentDisposition.FileName = If(inner.FileName, "message.eml")
                    builder.Attachments.Add(part)
                End If
            Next
            message.Body = builder.ToMessageBody()
            Return message
        End Function

        ''' <summary>The message class Outlook gives a message of this MIME structure.</summary>
        Friend Shared Function MessageClassOf(ByVal message As MimeKit.MimeMessage) As String
            If message Is Nothing Then Return "IPM.Note"
            If TypeOf message.Body Is MimeKit.Cryptography.MultipartSigned Then Return "IPM.Note.SMIME.MultipartSigned"
            If message.Body IsNot Nothing AndAlso message.Body.ContentType.IsMimeType("application", "pkcs7-mime") Then Return "IPM.Note.SMIME"
            If message.Body IsNot Nothing AndAlso message.Body.ContentType.IsMimeType("application", "x-pkcs7-mime") Then Return "IPM.Note.SMIME"
            Return "IPM.Note"
        End Function

        ''' <summary>PR_SECURITY_FLAGS from the MIME structure: 1 encrypted, 2 signed.</summary>
        Friend Shared Function SecurityFlags(ByVal message As MimeKit.MimeMessage) As Integer
            If message Is Nothing OrElse message.Body Is Nothing Then Return 0
            If TypeOf message.Body Is MimeKit.Cryptography.MultipartSigned Then Return 2
            If TypeOf message.Body Is MimeKit.Cryptography.ApplicationPkcs7Mime Then
                Dim p As MimeKit.Cryptography.ApplicationPkcs7Mime = CType(message.Body, MimeKit.Cryptography.ApplicationPkcs7Mime)
                If p.SecureMimeType = MimeKit.Cryptography.SecureMimeType.SignedData Then Return 2
                If p.SecureMimeType = MimeKit.Cryptography.SecureMimeType.EnvelopedData OrElse
                   p.SecureMimeType = MimeKit.Cryptography.SecureMimeType.AuthEnvelopedData Then Return 1
                Return 0
            End If
            Return 0
        End Function

        ''' <summary>Plain or HTML, as the body parts say.</summary>
        Friend Shared Function BodyFormatOf(ByVal message As MimeKit.MimeMessage) As OlBodyFormat
            If message Is Nothing Then Return OlBodyFormat.olFormatPlain
            If message.HtmlBody IsNot Nothing Then Return OlBodyFormat.olFormatHTML
            Return OlBodyFormat.olFormatPlain
        End Function

        ''' <summary>
        ''' The parts that MAPI keeps as attachments: every leaf that is not the body text, an S/MIME
        ''' signature, or (for an opaque S/MIME message) the whole body as smime.p7m.
        ''' </summary>
        Friend Shared Function AttachmentEntities(ByVal message As MimeKit.MimeMessage) As System.Collections.Generic.List(Of MimeKit.MimeEntity)
            Dim list As New System.Collections.Generic.List(Of MimeKit.MimeEntity)
            If message Is Nothing OrElse message.Body Is Nothing Then Return list
            If TypeOf message.Body Is MimeKit.MimePart AndAlso Not TypeOf message.Body Is MimeKit.TextPart Then
                list.Add(message.Body)
                Return list
            End If
            For Each entity As MimeKit.MimeEntity In message.BodyParts
                Dim type As MimeKit.ContentType = entity.ContentType
                If type.IsMimeType("application", "pkcs7-signature") OrElse type.IsMimeType("application", "x-pkcs7-signature") Then Continue For
                If TypeOf entity Is MimeKit.TextPart AndAlso Not entity.IsAttachment AndAlso String.IsNullOrEmpty(CType(entity, MimeKit.TextPart).FileName) Then Continue For
                list.Add(entity)
            Next
            Return list
        End Function

        ''' <summary>The plain text of the body: the text part, else the HTML part stripped of its tags.</summary>
        Friend Shared Function TextOf(ByVal message As MimeKit.MimeMessage) As String
            If message Is Nothing Then Return ""
            If message.TextBody IsNot Nothing Then Return message.TextBody
            If message.HtmlBody IsNot Nothing Then
                Dim text As String = System.Text.RegularExpressions.Regex.Replace(message.HtmlBody, "(?is)<(script|style)[^>]*>.*?</\1>", "")
                text = System.Text.RegularExpressions.Regex.Replace(text, "(?i)<br\s*/?>|</p>|</div>|</tr>|</h\d>", vbCrLf)
                text = System.Text.RegularExpressions.Regex.Replace(text, "<[^>]+>", "")
                Return System.Net.WebUtility.HtmlDecode(text).Trim()
            End If
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' A note, the item type that an inspector gets nothing for. UnRead and Save are there because the
    ''' module marks whatever item it printed as read.
    ''' </summary>
    Public Class NoteItem
        Public Sub New(ByVal subject As String)
            Me.Subject = subject
        End Sub
        Public Property Subject As String
        Public ReadOnly Property MessageClass As String = "IPM.StickyNote"
        Public Property UnRead As Boolean

        ''' <summary>
        ''' Save does nothing for a note in this stub, whereas Outlook stores the note.
        ''' </summary>
        Public Sub Save()
        End Sub
    End Class
End Namespace
