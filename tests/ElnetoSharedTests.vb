Imports System.IO
Imports System.Windows.Forms
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The rules of ElnetoShared that the module's filters, hotkeys, Outlook's print setting and the
''' attachment printing rest on.
''' </summary>
Public Class ElnetoSharedTests

    <Theory>
    <InlineData("Report.PDF", "*.pdf", True)>
    <InlineData("invoice.pdf", "inv?ice.*", True)>
    <InlineData("image001.png", "image???.png", True)>
    <InlineData("image01.png", "image???.png", False)>
    <InlineData("report.pdfx", "*.pdf", False)>
    <InlineData("report.pdf", "*.doc", False)>
    Public Sub CompareMatchesWildcardsIgnoringCase(text As String, pattern As String, isMatch As Boolean)
        ' Any nonzero result of YSUtil_Compare counts as a match, and case is ignored, so
        ' "Report.PDF" matches "*.pdf". Each ? takes exactly one character, so "image01.png" fails
        ' against "image???.png" because only "01" is left for three places. A pattern must match
        ' to the end, so "report.pdfx" fails against "*.pdf".
        Assert.Equal(isMatch, YSUtil_Compare(text, pattern) <> 0)
    End Sub

    <Fact>
    Public Sub KeywordsSplitAtTheDelimiterWithZeroBasedItems()
        ' Both lists set KeywordListDelimiter before KeywordList, and the delimiter may be longer
        ' than one character, as "; " is here.
        Dim forms As New CKeywords
        forms.KeywordListDelimiter = "; "
        forms.KeywordList = "IPM.Note.Secure; IPM.Note.Voice"
        Assert.Equal(2, forms.PhraseCount())
        ' PhraseItem is zero-based: of two phrases, 0 is the first and 1 the last.
        Assert.Equal("IPM.Note.Secure", forms.PhraseItem(0))
        Assert.Equal("IPM.Note.Voice", forms.PhraseItem(1))

        Dim exceptions As New CKeywords
        exceptions.KeywordListDelimiter = ";"
        ' The exception list uses a bare ";" with no space, and its items are wildcard patterns of
        ' the kind YSUtil_Compare matches.
        exceptions.KeywordList = "*.gif;logo*.jpg;*.p7s"
        Assert.Equal(3, exceptions.PhraseCount())
        Assert.Equal("*.gif", exceptions.PhraseItem(0))
        Assert.Equal("*.p7s", exceptions.PhraseItem(2))
    End Sub

    <Fact>
    Public Sub HotkeyTextsConvertToMatchingKeystrokes()
        ' Modifiers must match exactly: "Ctrl+Shift+P" fails with Control alone, and "F8" fails
        ' when Shift is added.
        Assert.True(YSUtil_ConvertToHotkey("F8").IsMatch(New HookLibrary.KeyStroke(Keys.F8, Keys.None)))
        Assert.True(YSUtil_ConvertToHotkey("Ctrl+Shift+P").IsMatch(New HookLibrary.KeyStroke(Keys.P, Keys.Control Or Keys.Shift)))
        Assert.True(YSUtil_ConvertToHotkey("Alt+F9").IsMatch(New HookLibrary.KeyStroke(Keys.F9, Keys.Alt)))
        Assert.False(YSUtil_ConvertToHotkey("Ctrl+Shift+P").IsMatch(New HookLibrary.KeyStroke(Keys.P, Keys.Control)))
        Assert.False(YSUtil_ConvertToHotkey("F8").IsMatch(New HookLibrary.KeyStroke(Keys.F8, Keys.Shift)))
    End Sub

    <Fact>
    Public Sub RegistryValueRoundTripsOnAnOpenKeyOnly()
        Const keyPath As String = "Software\PrintOnDemandTests\Outlook\Printing"
        Dim myReg As New CRegistry
        ' The key is created first because OpenKey on a missing key returns nonzero, as the
        ' Missing check below shows; Close releases the handle CreateSubKey returns.
        Registry.CurrentUser.CreateSubKey(keyPath).Close()
        Try
            ' OpenKey returns 0 on success.
            Assert.Equal(0, myReg.OpenKey(keyPath, RegistryHive.CurrentUser, RegistryKeyPermissionCheck.ReadWriteSubTree))
            ' With no value stored, GetLong returns the default, 5. Storing 0 afterwards must read
            ' back as 0, not 5, so a stored zero is told apart from a missing value.
            Assert.Equal(5, myReg.GetLong("Print Attachments", 5))
            myReg.PutLong("Print Attachments", 1)
            Assert.Equal(1, myReg.GetLong("Print Attachments", 5))
            myReg.PutLong("Print Attachments", 0)
            Assert.Equal(0, myReg.GetLong("Print Attachments", 5))
            myReg.CloseKey()

            ' CloseKey is still called after the failed open.
            Assert.NotEqual(0, myReg.OpenKey(keyPath & "\Missing", RegistryHive.CurrentUser, RegistryKeyPermissionCheck.ReadWriteSubTree))
            myReg.CloseKey()
        Finally
            ' The whole test tree is removed even when an assertion fails.
            Registry.CurrentUser.DeleteSubKeyTree("Software\PrintOnDemandTests")
        End Try
    End Sub

    <Fact>
    Public Sub RealAttachmentsLeaveOutInlineParts()
        Dim body As New MimeKit.BodyBuilder
        body.HtmlBody = "<p>See the logo <img src=""cid:logo""></p>"
        ' The picture is an inline part: its ContentId "logo" is what the HTML's cid:logo points
        ' to.
        body.LinkedResources.Add("logo.png", New Byte() {137, 80, 78, 71}).ContentId = "logo"
        body.Attachments.Add("report.txt", System.Text.Encoding.ASCII.GetBytes("quarterly report"))
        Dim message As New MimeKit.MimeMessage
        message.From.Add(New MimeKit.MailboxAddress("Ann", "ann@example.com"))
        message.To.Add(New MimeKit.MailboxAddress("Bob", "bob@example.com"))
        message.Subject = "Report"
        message.Body = body.ToMessageBody()
        Dim emlPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".eml")
        message.WriteTo(emlPath)
        Try
            Dim olApp As New Microsoft.Office.Interop.Outlook.Application
            Dim session As New Redemption.RDOSession
            session.MAPIOBJECT = olApp.Session.MAPIOBJECT
            Dim mail As Redemption.RDOMail = session.GetRDOObjectFromOutlookObject(olApp.CreateItem(0))
            mail.Import(emlPath, 1024)
            ' Redemption counts both the inline picture and the file as attachments.
            Assert.Equal(2, mail.Attachments.Count)

            Dim real As New CRealAttachments
            real.Section = "PrintOnDemand"
            real.olApp = olApp
            ' CRealAttachments leaves the inline part out, so one remains, and Item is zero-based.
            Assert.Equal(1, real.Count(mail))
            Assert.Equal("report.txt", real.Item(0).FileName)
        Finally
            File.Delete(emlPath)
        End Try
    End Sub
End Class
