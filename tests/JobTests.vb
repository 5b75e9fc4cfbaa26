Imports Microsoft.Office.Core
Imports Xunit

''' <summary>
''' One test a job, through the module as the host example joins it: CreateObject, IModuleAPI,
''' the stand-in engine and Outlook, and the host's commands.
''' </summary>
Public Class JobTests
    Inherits SpoolTestBase

    ''' <summary>
    ''' Collects everything the hosts write, so tests can search it as one text afterwards.
    ''' </summary>
    Private ReadOnly m_out As New IO.StringWriter

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String))
        Try
            ' The section is deleted so each test starts from first-run defaults. DeleteSetting
            ' throws ArgumentException when the section does not exist, which is ignored.
            DeleteSetting(AppTitle(), Section)
        Catch ex As ArgumentException
        End Try
        ' The host creates Outlook's "Print Attachments" value afresh, as 1.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Outlook\Printing").DeleteValue("Print Attachments", False)
    End Sub

    ''' <summary>
    ''' Each call makes a new Host over the "mail" folder beside the test binaries and runs the
    ''' commands in order. Calling it again, as the explorer test does, starts a second Host that
    ''' reads the settings the first one left.
    ''' </summary>
    Private Function Start(ParamArray commands As String()) As Host
        ' The writer is wrapped with TextWriter.Synchronized so that every Host in a test can
        ' share m_out safely.
        Dim example As New Host(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mail"), IO.TextWriter.Synchronized(m_out))
        For Each line In commands
            example.Execute(line)
        Next
        Return example
    End Function

    Private Shared Function Setting(ByVal name As String) As String
        ' A missing setting reads as "".
        Return GetSetting(AppTitle(), Section, name, "")
    End Function

    Private Shared Function Caption(ByVal buttons As List(Of CommandBarButton), ByVal id As Integer) As String
        ' Gives Nothing when no button has the id, so an assertion on the caption fails instead of
        ' throwing.
        Dim button = buttons.Find(Function(b) b.Id = id)
        Return If(button Is Nothing, Nothing, button.Caption)
    End Function

    Private Shared Function Unread(ByVal example As Host, ByVal index As Integer) As Boolean
        ' The index is the same item number that the host's select and open commands use.
        Return CType(example.Folders(0).Items.Item(index), Microsoft.Office.Interop.Outlook.MailItem).UnRead
    End Function

    <Fact>
    Public Sub StartUp_SavesItsSettings_AndTheCachedWordOptionsComeBackAfterAPrint()
        Dim word As New Microsoft.Office.Interop.Word.Application
        ' Spell-as-you-type is switched on before the module starts, and it must still be on after
        ' a print.
        word.Options.CheckSpellingAsYouType = True
        Dim example = Start()
        Threading.Thread.Sleep(1000)

        ' The saved AddInId and the module's Key are both "22".
        Assert.Equal("22", Setting("AddInId"))
        Assert.Equal(ElnetoShared.CYSUtil.YSUtil_GetTempFolderPath(), Setting("TempPath"))
        Assert.Equal("22", example.Module.Key)
        Assert.Equal("Print On Demand", example.Module.FriendlyName)
        Assert.Equal("", example.Module.User)

        example.Execute("select 3")
        ' Button 1 is Print Email, as the caption checks elsewhere show.
        example.Execute("click 1")
        Assert.Single(example.Jobs)
        Assert.True(word.Options.CheckSpellingAsYouType)
    End Sub

    <Fact>
    Public Sub ExplorerOpen_WritesFirstRunDefaults_AddsWhatIsEnabled_AndClearsTheTempFolder()
        Dim example = Start()
        Assert.Equal("1", Setting("EnablePrintEmailButton"))
        Assert.Equal("F8 key", Setting("HotKeyEmailDisplay"))
        ' First-run defaults enable the explorer buttons 1, 2 and 5 (Email, Attachments, Both),
        ' but no hotkey.
        Assert.Equal({1, 2, 5}, example.Engine.ExplorerButtons.Select(Function(b) b.Id).ToArray())
        Assert.Equal("Print Email", Caption(example.Engine.ExplorerButtons, 1))
        Assert.Empty(example.Engine.Hotkeys)
        Assert.Single(example.Engine.Subscriptions)

        ' TempPath is joined straight to the file name, so the stored path ends with a separator.
        Dim leftOver As String = Setting("TempPath") & "left-over.txt"
        IO.File.WriteAllText(leftOver, "x")
        example.Execute("set EnablePrintBothButton 0")
        example.Execute("set EnablePrintEmailHotkey 1")
        ' The new Host reads the changed settings: button 5 is gone, F8 is registered, and the
        ' start-up clears the left-over file.
        example = Start()
        Assert.Equal({1, 2}, example.Engine.ExplorerButtons.Select(Function(b) b.Id).ToArray())
        Assert.Equal("F8", example.Engine.Hotkeys.Single().ToString())
        Assert.False(IO.File.Exists(leftOver))
    End Sub

    <Fact>
    Public Sub InspectorOpen_AddsButtonsAndActionsMenu_ButNothingForANote()
        Dim example = Start("open 3")
        ' Inspector buttons 3, 4 and 6 mirror explorer buttons 1, 2 and 5, and each gets an entry
        ' with the same id under the Actions menu.
        Assert.Equal({3, 4, 6}, example.Engine.InspectorButtons.Select(Function(b) b.Id).ToArray())
        Assert.Equal("Print Email", Caption(example.Engine.InspectorButtons, 3))
        Assert.Equal({3, 4, 6}, example.Engine.Menus.Select(Function(m) m.Id).ToArray())
        Assert.All(example.Engine.Menus, Sub(m) Assert.Equal("Actions", m.Menu))
        Assert.Equal({"Print Email", "Print Attachments", "Print Both"}, example.Engine.Menus.Select(Function(m) m.Caption).ToArray())

        example.Execute("close")
        example.Execute("folder Notes")
        example.Execute("open 1")
        ' An open note gets no buttons and no menu entries.
        Assert.Empty(example.Engine.InspectorButtons)
        Assert.Empty(example.Engine.Menus)
    End Sub

    <Fact>
    Public Sub PrintEmail_PrintsTheSelectionLastToFirst_MarksItRead_AndRestoresOutlooksSetting()
        ' With items 1 and 3 selected, item 3 ("Plain hello") prints first and item 1 second.
        Dim example = Start("select 1 3", "click 1")
        Dim printed = Jobs()
        Assert.Equal(2, printed.Count)
        Assert.Contains("Plain hello", printed(0))
        Assert.Contains("HTML with picture", printed(1))
        Assert.False(Unread(example, 1))
        Assert.False(Unread(example, 3))
        ' During the print the Outlook value is set to 0. Afterwards it goes back to the 1 the
        ' host created, because the constructor removed any older value.
        Assert.Contains("(Outlook 'Print Attachments' = 0)", m_out.ToString())
        Assert.Equal("1", example.PrintAttachmentsValue())

        ' With MarkAsReadWanted 0, item 2 stays unread after its print.
        example.Execute("set MarkAsReadWanted 0")
        example.Execute("select 2")
        example.Execute("click 1")
        Assert.True(Unread(example, 2))
    End Sub

    <Fact>
    Public Sub PrintEmail_AClickWhileAPrintWaits_RunsItsOwnPrint_AndBothItemsAreMarkedRead()
        ' One print on its own first: Mono's WinForms can't load its fonts for two boxes at once.
        Dim example = Start("select 1", "click 1", "select 3")
        ' The one-millisecond timer fires on the first pass of the message loop, which comes while
        ' the click 1 print is waiting. It stops itself so that it fires only once.
        Dim clickDuringTheWait As New Windows.Forms.Timer With {.Interval = 1}
        AddHandler clickDuringTheWait.Tick, Sub()
                                                clickDuringTheWait.Stop()
                                                example.Execute("select 2")
                                                example.Execute("click 5")
                                            End Sub
        clickDuringTheWait.Start()
        example.Execute("click 1")
        ' Five jobs: one for item 1, one for item 3, and three for item 2's Print Both (the mail,
        ' the nested mail and that mail's attachment).
        Assert.Equal(5, Jobs().Count)
        Assert.False(Unread(example, 2))
        Assert.False(Unread(example, 3))
    End Sub

    <Fact>
    Public Sub PrintEmail_WithPrintWithOutlook_PrintsThroughTheMailItself()
        Dim example = Start("set PrintWithOutlook 1", "select 3", "click 1")
        Dim printed = Jobs().Single()
        Assert.Contains("Plain hello", printed)
        ' Printing through the mail itself leaves no ".mhtml" text in the job.
        Assert.DoesNotContain(".mhtml", printed)
    End Sub

    <Fact>
    Public Sub NothingSelected_ShowsLanguageString36_ForEachExplorerButton()
        Dim example = Start("select none")
        For Each id In {1, 2, 5}
            ' The shown boxes are reset before each button, so a box from the previous click can't
            ' satisfy the check.
            BoxCloser.Reset()
            example.Execute("click " & id)
            Assert.Contains(BoxCloser.Shown(), Function(t) t.Contains("Please select at least one item to print."))
        Next
        Assert.Empty(example.Jobs)
    End Sub

    <Fact>
    Public Sub PrintAttachments_PrintsEachRealAttachment_ButNotTheMail()
        Dim example = Start("select 1", "click 2")
        ' Item 1 has a single real attachment, and only that attachment prints. The mail is still
        ' marked read.
        Dim printed = Jobs().Single()
        Assert.DoesNotContain("Subject: HTML with picture", printed)
        Assert.False(Unread(example, 1))
    End Sub

    <Fact>
    Public Sub PrintBoth_PrintsTheMail_AndANestedMailWithItsOwnAttachment()
        Dim example = Start("select 2", "click 5")
        Dim printed = Jobs()
        ' The forward prints first; the nested message and its attachment may follow in either
        ' order.
        Assert.Equal(3, printed.Count)
        Assert.Contains("Fw: Inner message", printed(0))
        Assert.Contains(printed.Skip(1), Function(t) t.Contains("Subject: Inner message"))
    End Sub

    <Fact>
    Public Sub SignedItem_IsOpenedThroughItsContent_AndPrinted()
        Dim example = Start("select 4", "click 5")
        Dim printed = Jobs()
        ' Only a lower bound is checked, since the number of parts the signed item yields is not
        ' fixed here.
        Assert.True(printed.Count >= 2)
        Assert.Contains("Signed note", printed(0))
        Assert.False(Unread(example, 4))
    End Sub

    <Fact>
    Public Sub InspectorButtonsAndMenuEntries_PrintTheOpenItem()
        Dim example = Start("open 1", "click 3")
        Assert.Contains("HTML with picture", Jobs().Single())
        ' Menu entry 4 prints the attachment only. Entry 6 then adds two jobs, the mail and its
        ' attachment, for four in all.
        example.Execute("menu 4")
        Assert.Equal(2, example.Jobs.Count)
        Assert.DoesNotContain("Subject: HTML with picture", Jobs()(1))
        example.Execute("menu 6")
        Assert.Equal(4, example.Jobs.Count)
    End Sub

    <Fact>
    Public Sub Hotkeys_WorkOnlyWhenEnabled_AndActOnTheActiveWindow()
        ' The hotkey is off by default, so F8 prints nothing.
        Dim example = Start("select 3", "key F8")
        Assert.Empty(example.Jobs)

        example.Execute("set EnablePrintEmailHotkey 1")
        ' The changed setting is followed by the refresh message, as the settings-message test
        ' also does.
        example.Execute("message RefreshEmailHotkey")
        example.Execute("key F8")
        Assert.Contains("Plain hello", Jobs().Single())

        example.Execute("open 1")
        ' With item 1 open, F8 prints the open item, not the selected item 3.
        example.Execute("key F8")
        Assert.Contains("HTML with picture", Jobs()(1))
    End Sub

    <Fact>
    Public Sub FolderChange_EmailCaptionFollowsTheFoldersItemType()
        Dim example = Start()
        ' The caption of button 1 follows the item type of each folder, and going back to the
        ' Inbox restores "Print Email".
        For Each pair In {({"Calendar", "Print Appointments"}), ({"Contacts", "Print Contacts"}), ({"Tasks", "Print Tasks"}), ({"Notes", "Print Notes"}), ({"Inbox", "Print Email"})}
            example.Execute("folder " & pair(0))
            Assert.Equal(pair(1), Caption(example.Engine.ExplorerButtons, 1))
        Next
    End Sub

    <Fact>
    Public Sub SettingsMessages_RefreshEachButtonAndHotkey()
        Dim example = Start()
        ' Each pair maps a setting name to its explorer button id, and each change is followed by
        ' its Refresh message.
        For Each pair In {({"Email", "1"}), ({"Attachments", "2"}), ({"Both", "5"})}
            example.Execute("set EnablePrint" & pair(0) & "Button 0")
            example.Execute("message Refresh" & pair(0) & "Button")
            Assert.DoesNotContain(example.Engine.ExplorerButtons, Function(b) b.Id = CInt(pair(1)))
            example.Execute("set EnablePrint" & pair(0) & "Button 1")
            example.Execute("message Refresh" & pair(0) & "Button")
            Assert.Contains(example.Engine.ExplorerButtons, Function(b) b.Id = CInt(pair(1)))

            example.Execute("set EnablePrint" & pair(0) & "Hotkey 1")
            example.Execute("message Refresh" & pair(0) & "Hotkey")
            Assert.Single(example.Engine.Hotkeys)
            example.Execute("set EnablePrint" & pair(0) & "Hotkey 0")
            example.Execute("message Refresh" & pair(0) & "Hotkey")
            Assert.Empty(example.Engine.Hotkeys)
        Next
    End Sub

    <Fact>
    Public Sub Shutdown_AfterPrinting_EndsWithoutAnError()
        Dim example = Start("select 3", "click 1")
        BoxCloser.Reset()
        ' Execute returns False for quit here, and no box appears after the reset.
        Assert.False(example.Execute("quit"))
        Assert.Empty(BoxCloser.Shown())
    End Sub
End Class
