Imports System.IO
Imports Xunit
Imports ElnetoInterfaceEngine
Imports Microsoft.Office.Interop.Outlook
Imports PrintOnDemand.PrintOnDemandShared

''' <summary>
''' Mails as the module meets them: signed and encrypted ones detected (message class and security
''' flags) and printed from their signed content, attachments saved under a free name, and attached
''' mails imported and printed with their own attachments, from a mail and from a zip. The sample
''' mails of stubs/mail are used; S/MIME signed-data and enveloped mails are made here. Every print
''' lands as a job file in a spool folder of the test's own.
''' </summary>
Public Class MailTests
    Inherits SpoolTestBase

    Private Const OwnerName As String = "Mailbox Owner"
    Private ReadOnly m_cleanUp As New List(Of String)
    Private m_module As IModuleAPI
    Private m_engine As Engine

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {
                   {"SuppressZeroNotifications", "1"}, {"ExceptionsList", ""}, {"PrintWithOutlook", "0"}, {"PauseForSeconds", "0"},
                   {"MarkAsReadWanted", "1"}})
    End Sub

    Public Overrides Sub Dispose()
        If m_module IsNot Nothing Then m_module.YSShutdown()
        For Each f As String In m_cleanUp
            File.Delete(f)
        Next
        MyBase.Dispose()
    End Sub

    ''' <summary>A sample mail of stubs/mail, found from the test binary upwards.</summary>
    Private Shared Function Sample(ByVal name As String) As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do While folder IsNot Nothing
            Dim candidate As String = Path.Combine(folder, "stubs", "mail", name)
            If File.Exists(candidate) Then Return candidate
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Throw New FileNotFoundException("Sample mail not found", name)
    End Function

    ' ---- S/MIME mails made here: signed-data (opaque signed) and enveloped (encrypted) ----

    Private Shared Function SecureMail(ByVal fileName As String, ByVal subject As String, ByVal text As String, ByVal encrypt As Boolean, ByVal folder As String) As String
        Dim generator As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        generator.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 2048))
        Dim keys = generator.GenerateKeyPair()
        Dim certificates As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        Dim name As New Org.BouncyCastle.Asn1.X509.X509Name("CN=Erin Example, E=erin@example.com")
        certificates.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        certificates.SetIssuerDN(name)
        certificates.SetSubjectDN(name)
        certificates.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        certificates.SetNotAfter(DateTime.UtcNow.AddDays(30))
        certificates.SetPublicKey(keys.Public)
        Dim certificate = certificates.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", keys.Private))

        Dim message As New MimeKit.MimeMessage()
        message.From.Add(New MimeKit.MailboxAddress("Erin Example", "erin@example.com"))
        message.To.Add(New MimeKit.MailboxAddress("Bob Example", "bob@example.com"))
        message.Subject = subject
        Dim content As New MimeKit.TextPart("plain") With {.Text = text}
        Using context As New MimeKit.Cryptography.TemporarySecureMimeContext()
            If encrypt Then
                Dim recipients As New MimeKit.Cryptography.CmsRecipientCollection()
                recipients.Add(New MimeKit.Cryptography.CmsRecipient(certificate))
                message.Body = MimeKit.Cryptography.ApplicationPkcs7Mime.Encrypt(context, recipients, content)
            Else
                message.Body = MimeKit.Cryptography.ApplicationPkcs7Mime.Sign(context, New MimeKit.Cryptography.CmsSigner(certificate, keys.Private), content)
            End If
        End Using
        Dim mailPath As String = Path.Combine(folder, fileName)
        message.WriteTo(mailPath)
        Return mailPath
    End Function

    ' ---- The module as the engine runs it ----

    ''' <summary>Starts the module on an Inbox made of the mail files in a folder, as the host does.</summary>
    Private Function StartModule(ByVal mailFolder As String) As Explorer
        Dim app As New Application
        app.GetNamespace("MAPI").CurrentUserName = OwnerName
        ' Outlook keeps its print options under this key; the module sets and restores a value in it.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Outlook\Printing").Close()
        m_engine = New Engine(app)
        Dim moduleAssembly = GetType(CPrintItem).Assembly
        m_module = CType(CreateObject("CPrintOnDemand_NET.CPrintOnDemand"), IModuleAPI)
        Dim engineObject As Object = m_engine
        m_module.YSStartup(engineObject)
        Dim explorer As New Explorer(MAPIFolder.FromDirectory(mailFolder, "Inbox"))
        app.Explorer = explorer
        m_module.YSExplorerOpen(explorer)
        Return explorer
    End Function

    ''' <summary>Selects one item, clicks an explorer button and returns the jobs that landed.</summary>
    Private Function Click(ByVal explorer As Explorer, ByVal item As MailItem, ByVal buttonId As Integer) As List(Of String)
        Dim before As New HashSet(Of String)(JobFiles())
        explorer.Selection.Clear()
        explorer.Selection.Add(item)
        Dim cancel As Boolean
        m_module.YSButtonAction(buttonId, cancel)
        Return JobFiles().Where(Function(f) Not before.Contains(f)).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    ''' <summary>Where the module's log lines have got to in the engine's log file.</summary>
    Private Function LogLength() As Long
        Return If(File.Exists(m_engine.LogPath), New FileInfo(m_engine.LogPath).Length, 0)
    End Function

    Private Function LogSince(ByVal start As Long) As String
        Using stream As New FileStream(m_engine.LogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            stream.Seek(start, SeekOrigin.Begin)
            Return New StreamReader(stream).ReadToEnd()
        End Using
    End Function

    Private Shared Function ItemWithSubject(ByVal explorer As Explorer, ByVal subject As String) As MailItem
        Dim items As Items = explorer.CurrentFolder.Items
        For i As Integer = 1 To items.Count
            If CType(items.Item(i), MailItem).Subject = subject Then Return CType(items.Item(i), MailItem)
        Next
        Throw New InvalidOperationException("No item " & subject)
    End Function

    <Fact>
    Public Sub SignedMails_AreDetectedAndPrintedFromTheirSignedContent_EncryptedOnesAreRefused()
        Dim inbox As String = Path.Combine(m_dir, "inbox")
        Directory.CreateDirectory(inbox)
        File.Copy(Sample("plain.eml"), Path.Combine(inbox, "plain.eml"))
        File.Copy(Sample("signed.eml"), Path.Combine(inbox, "signed.eml"))
        SecureMail("opaque.eml", "Opaque signed", "Opaque signed body text.", False, inbox)
        SecureMail("sealed.eml", "Sealed", "Sealed body text.", True, inbox)
        Dim explorer As Explorer = StartModule(inbox)

        ' multipart/signed: told by its message class, printed from the signed part.
        Dim signed As MailItem = ItemWithSubject(explorer, "Signed note")
        Dim logStart As Long = LogLength()
        Dim printed As List(Of String) = Click(explorer, signed, 1)
        Assert.Single(printed)
        Assert.Contains("This message is signed.", printed(0))
        Assert.Contains("Subject: Signed note", printed(0))
        Assert.Contains("MessageClass: ipm.note.smime.multipartsigned; Signed: True", LogSince(logStart))
        Assert.False(signed.UnRead)

        ' Its attachments are those of the signed content: the signature is not one of them.
        printed = Click(explorer, signed, 2)
        Assert.Single(printed)
        Assert.Matches("terms(-\d+)?\.txt$", Source(printed(0)))
        Assert.Contains("Signed terms: none.", printed(0))

        ' S/MIME signed-data: the content is taken out of the signature.
        Dim opaque As MailItem = ItemWithSubject(explorer, "Opaque signed")
        logStart = LogLength()
        printed = Click(explorer, opaque, 1)
        Assert.Single(printed)
        Assert.Contains("Opaque signed body text.", printed(0))
        Assert.Contains("MessageClass: ipm.note.smime; Signed: True", LogSince(logStart))

        ' A plain mail: the class does not tell, so the security flags are read, and are 0.
        Dim plain As MailItem = ItemWithSubject(explorer, "Plain hello")
        logStart = LogLength()
        printed = Click(explorer, plain, 1)
        Assert.Single(printed)
        Assert.Contains("this is a plain text mail without attachments.", printed(0))
        Dim log As String = LogSince(logStart)
        Assert.Contains("MessageClass: ipm.note; Signed: False", log)
        Assert.Contains("Original flag value is: 0", log)

        ' Enveloped data needs the recipient's key: nothing prints, the error is shown, the item stays unread.
        Dim sealedItem As MailItem = ItemWithSubject(explorer, "Sealed")
        printed = Click(explorer, sealedItem, 1)
        Assert.Empty(printed)
        Assert.Contains(BoxCloser.Shown(), Function(t) t.Contains("cannot be decrypted"))
        Assert.True(sealedItem.UnRead)
        Assert.DoesNotContain(Jobs(), Function(j) j.Contains("Sealed body text."))
    End Sub

    <Fact>
    Public Sub Attachment_IsSavedUnderAFreeName_AndInlineImagesAreNotPrinted()
        ' html.eml, its notes.txt renamed so that no other run's file is in the way.
        Dim stem As String = "notes-" & Guid.NewGuid().ToString("N")
        Dim mailPath As String = Path.Combine(m_dir, "html.eml")
        File.WriteAllText(mailPath, File.ReadAllText(Sample("html.eml")).Replace("notes.txt", stem & ".txt"))
        Dim tempFolder As String = ElnetoShared.CYSUtil.YSUtil_GetUserTempFolder(False)
        m_cleanUp.AddRange({tempFolder & stem & ".txt", tempFolder & stem & "-0.txt", tempFolder & stem & "-1.txt"})

        ' The name is taken: the attachment gets "-0".
        File.WriteAllText(tempFolder & stem & ".txt", "an older file")
        Assert.True(PrinterFor(mailPath, False, True, False, OwnerName).PrintItem())
        Dim printed As List(Of String) = Jobs()
        Assert.Single(printed)
        Assert.EndsWith(stem & "-0.txt", Source(printed(0)))
        Assert.Contains("Notes for Bob: bring the report.", printed(0))
        Assert.Equal("an older file", File.ReadAllText(tempFolder & stem & ".txt"))
        Assert.Equal("Notes for Bob: bring the report.", File.ReadAllText(tempFolder & stem & "-0.txt").Trim())

        ' That one is taken too: "-1".
        Assert.True(PrinterFor(mailPath, False, True, False, OwnerName).PrintItem())
        printed = Jobs()
        Assert.Equal(2, printed.Count)
        Assert.Contains(printed, Function(j) Source(j).EndsWith(stem & "-1.txt"))
        ' The inline logo is part of the mail, not an attachment: it never prints on its own.
        Assert.DoesNotContain(printed, Function(j) Source(j).EndsWith(".png"))
    End Sub

    <Fact>
    Public Sub AttachedMail_IsImportedAndPrintedWithItsOwnAttachment()
        ' Print Both on nested.eml: the mail, the attached mail (owner's name on top) and its attachment.
        Assert.True(PrinterFor(Sample("nested.eml"), True, True, False, OwnerName).PrintItem())
        Dim printed As List(Of String) = Jobs()
        Assert.Equal(3, printed.Count)
        Assert.Contains("The mail below is attached.", printed(0))
        Dim inner As String = printed.Single(Function(j) j.Contains("Inner body text."))
        Assert.Contains("Subject: Inner message", inner)
        Assert.Contains("From: Grace Example", inner)
        Assert.Contains(OwnerName, inner)
        ' Saved under its own name, or with a number when an earlier file has that name.
        Dim note As String = printed.Single(Function(j) System.Text.RegularExpressions.Regex.IsMatch(Source(j), "inner-note(-\d+)?\.txt$"))
        Assert.Contains("Inner attachment text.", note)

        ' The same mail zipped: PrintZip imports it and prints it with its attachment.
        For Each f As String In JobFiles()
            File.Delete(f)
        Next
        Dim zipPath As String = Path.Combine(m_dir, "mails.zip")
        Using zip As New Ionic.Zip.ZipFile
            Dim innerMail As New MemoryStream
            MimeKit.MimeMessage.Load(Sample("nested.eml")).Attachments.OfType(Of MimeKit.MessagePart)().Single().Message.WriteTo(innerMail)
            zip.AddEntry("inner.eml", innerMail.ToArray())
            zip.Save(zipPath)
        End Using
        Dim printer As CPrintItem = PrinterFor(Nothing, True, True, False, OwnerName)
        Assert.True(printer.PrintZip(zipPath, False))
        printed = Jobs()
        Assert.Equal(2, printed.Count)
        Assert.Contains(printed, Function(j) j.Contains("Inner body text.") AndAlso j.Contains("Subject: Inner message"))
        Assert.Contains(printed, Function(j) j.Contains("Inner attachment text."))
        Assert.Equal("Inner message", printer.ProcessInfo.AttachmentEmail.Subject)
        Assert.DoesNotContain(BoxCloser.Shown(), Function(t) t.Contains("PrintZip"))
    End Sub
End Class
