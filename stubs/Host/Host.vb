' Host example (the start): a console program that plays the engine and Outlook around the module.
' It builds an Inbox from a folder of .eml/.msg files (and empty Calendar, Contacts, Tasks and a
' Notes folder), creates Outlook's Printing registry key, loads PrintOnDemand.dll, creates the
' module with CreateObject, starts it and opens an explorer. Then it takes typed commands (see
' Help) and prints what each step changed, every box it closed and every print job that landed.
Imports ElnetoInterfaceEngine
Imports Microsoft.Office.Interop.Outlook

Public Class Host
    Public ReadOnly App As New Application
    Public ReadOnly Engine As Engine
    Public ReadOnly [Module] As IModuleAPI
    Public ReadOnly Folders As New List(Of MAPIFolder)
    Public ReadOnly Explorer As Explorer
    ''' <summary>The job files seen in the spool, in the order they landed.</summary>
    Public ReadOnly Jobs As New List(Of String)
    Public ReadOnly PrintingKey As String
    Private ReadOnly m_out As IO.TextWriter
    Private ReadOnly m_seen As New HashSet(Of String)

    Public Sub New(ByVal mailFolder As String, ByVal out As IO.TextWriter)
        m_out = out
        BoxCloser.Reset()
        BoxCloser.Output = out
        Folders.Add(MAPIFolder.FromDirectory(mailFolder, "Inbox"))
        Folders.Add(New MAPIFolder("Calendar", OlItemType.olAppointmentItem))
        Folders.Add(New MAPIFolder("Contacts", OlItemType.olContactItem))
        Folders.Add(New MAPIFolder("Tasks", OlItemType.olTaskItem))
        Folders.Add(New MAPIFolder("Notes", OlItemType.olNoteItem))
        Folders(4).Items.Add(New NoteItem("Buy paper for the printer"))

        ' Outlook keeps its print options under this key; the module sets and restores
        ' "Print Attachments" around a print.
        PrintingKey = "Software\Microsoft\Office\" & App.Version.Split("."c)(0) & ".0\Outlook\Printing"
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(PrintingKey)
            If key.GetValue("Print Attachments") Is Nothing Then key.SetValue("Print Attachments", 1, Microsoft.Win32.RegistryValueKind.DWord)
        End Using
        For Each f In IO.Directory.GetFiles(PrintSpool.Spool.Folder())
            m_seen.Add(f)
        Next
        Dim watcher As New Threading.Thread(AddressOf WatchSpool)
        watcher.IsBackground = True
        watcher.Start()

        Engine = New Engine(App)
        Reflection.Assembly.Load("PrintOnDemand")
        [Module] = CType(CreateObject("CPrintOnDemand_NET.CPrintOnDemand"), IModuleAPI)
        m_out.WriteLine("Loaded {0} (key {1}, registry name {2}, version {3}, licensed to '{4}')", [Module].FriendlyName, [Module].Key, [Module].RegistryName, [Module].Version, [Module].User)
        m_out.WriteLine("Spool: " & PrintSpool.Spool.Folder())
        Dim engineObject As Object = Engine
        Run("start-up", Sub() [Module].YSStartup(engineObject))
        Explorer = New Explorer(Folders(0))
        App.Explorer = Explorer
        Run("explorer open", Sub() [Module].YSExplorerOpen(Explorer))
    End Sub

    Public Function CurrentFolder() As MAPIFolder
        Return Explorer.CurrentFolder
    End Function

    ''' <summary>Runs one command; False after quit.</summary>
    Public Function Execute(ByVal line As String) As Boolean
        Dim words As String() = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return True
        Dim arg As String = String.Join(" ", words.Skip(1))
        Dim cancel As Boolean
        Dim id As Integer
        Select Case words(0).ToLower()
            Case "list"
                List()
            Case "select"
                Explorer.Selection.Clear()
                For Each word In words.Skip(1)
                    If word <> "none" Then Explorer.Selection.Add(CurrentFolder().Items.Item(CInt(word)))
                Next
                m_out.WriteLine("{0} item(s) selected", Explorer.Selection.Count)
            Case "click"
                id = CInt(arg)
                Dim buttons = If(App.Inspector Is Nothing, Engine.ExplorerButtons, Engine.InspectorButtons)
                Dim button = buttons.Find(Function(b) b.Id = id)
                If button Is Nothing Then
                    m_out.WriteLine("There is no button {0} in the active window.", id)
                Else
                    Run("click '" & button.Caption & "'", Sub() [Module].YSButtonAction(id, cancel))
                End If
            Case "open"
                ' Outlook's own Application gives the open item window through its ActiveInspector
                ' method, and an item's window opens when the item is displayed. Here the host
                ' builds the Inspector around the chosen item and sets it on the Application
                ' itself.
                App.Inspector = New Inspector(CurrentFolder().Items.Item(CInt(arg)))
                Run("inspector open", Sub() [Module].YSInspectorOpen(App.Inspector))
            Case "close"
                If App.Inspector IsNot Nothing Then
                    Run("inspector close", Sub()
                                               [Module].YSInspectorClose(App.Inspector)
                                               Engine.InspectorButtons.Clear()
                                               Engine.Menus.Clear()
                                               App.Inspector = Nothing
                                           End Sub)
                End If
            Case "menu"
                id = CInt(arg)
                If Engine.Menus.Exists(Function(m) m.Id = id) Then
                    Run("menu " & id, Sub() [Module].YSMenuAction(id, cancel))
                Else
                    m_out.WriteLine("There is no menu entry {0}.", id)
                End If
            Case "key"
                Dim stroke As HookLibrary.KeyStroke = ParseKey(arg)
                If Engine.Hotkeys.Exists(Function(k) k.IsMatch(stroke)) Then
                    Run("key " & stroke.ToString(), Sub() [Module].YSHotkeyAction(stroke))
                Else
                    m_out.WriteLine("No hotkey {0} is registered; Outlook gets the key.", stroke)
                End If
            Case "folder"
                Dim folder = Folders.Find(Function(f) f.Name.Equals(arg, StringComparison.OrdinalIgnoreCase))
                If folder Is Nothing Then
                    m_out.WriteLine("No folder " & arg)
                Else
                    Run("folder " & folder.Name, Sub()
                                                     Explorer.CurrentFolder = folder
                                                     Explorer.Selection.Clear()
                                                     If Engine.Subscriptions.Contains(EventSelectors.EventSelectorType.OutlookExplorerCurrentFolderChange) Then
                                                         Dim item As Object = Explorer
                                                         [Module].YSItemEvent(EventSelectors.EventSelectorType.OutlookExplorerCurrentFolderChange, item, cancel, "", "")
                                                     End If
                                                 End Sub)
                End If
            Case "set"
                SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "PrintOnDemand", words(1), String.Join(" ", words.Skip(2)))
                m_out.WriteLine("{0} = {1}", words(1), String.Join(" ", words.Skip(2)))
            Case "message"
                Run("message " & arg, Sub() [Module].YSSendMessage(arg))
            Case "tick"
                BoxCloser.TickCheckBoxes = (arg.ToLower() = "on")
            Case "quit"
                Run("shutdown", Sub() [Module].YSShutdown())
                Return False
            Case Else
                Help()
        End Select
        Return True
    End Function

    Private Sub Help()
        m_out.WriteLine("Commands: list | select N [N...] | select none | click ID | open N | close | menu ID | key KEYS (F8, Ctrl+Shift+P) |")
        m_out.WriteLine("          folder NAME | set SETTING VALUE | message NAME | tick on|off (tick box check boxes) | quit")
    End Sub

    Private Sub List()
        For Each folder In Folders
            m_out.WriteLine("{0}{1} ({2} items)", folder.Name, If(folder Is CurrentFolder(), " [current]", ""), folder.Items.Count)
        Next
        Dim items = CurrentFolder().Items
        For i As Integer = 1 To items.Count
            Dim item As Object = items.Item(i)
            Dim unread As String = ""
            If TypeOf item Is MailItem Then unread = If(item.UnRead, "[unread] ", "[read] ")
            m_out.WriteLine("  {0}. {1}{2} ({3})", i, unread, item.Subject, item.MessageClass)
        Next
        For Each line In Engine.State()
            m_out.WriteLine("  " & line)
        Next
    End Sub

    Private Function ParseKey(ByVal text As String) As HookLibrary.KeyStroke
        Dim stroke As New HookLibrary.KeyStroke
        For Each part In text.Split("+"c)
            Select Case part.Trim().ToLower()
                Case "ctrl", "control" : stroke.Modifiers = stroke.Modifiers Or System.Windows.Forms.Keys.Control
                Case "shift" : stroke.Modifiers = stroke.Modifiers Or System.Windows.Forms.Keys.Shift
                Case "alt" : stroke.Modifiers = stroke.Modifiers Or System.Windows.Forms.Keys.Alt
                Case Else : stroke.Key = CType([Enum].Parse(GetType(System.Windows.Forms.Keys), part.Trim(), True), System.Windows.Forms.Keys)
            End Select
        Next
        Return stroke
    End Function

    ''' <summary>Engine state, captions and read flags: the lines whose changes a step prints.</summary>
    Private Function Snapshot() As List(Of String)
        Dim lines = Engine.State()
        For Each folder In Folders
            For i As Integer = 1 To folder.Items.Count
                Dim item As Object = folder.Items.Item(i)
                If TypeOf item Is MailItem Then lines.Add(String.Format("{0} item {1} '{2}' {3}", folder.Name, i, item.Subject, If(item.UnRead, "unread", "read")))
            Next
        Next
        If App.Inspector IsNot Nothing Then lines.Add("inspector open on '" & App.Inspector.CurrentItem.Subject & "'")
        lines.Add("explorer folder " & CurrentFolderName())
        lines.Add("Outlook 'Print Attachments' = " & PrintAttachmentsValue())
        Return lines
    End Function

    Private Function CurrentFolderName() As String
        If Explorer Is Nothing Then Return "(none)"
        Return Explorer.CurrentFolder.Name
    End Function

    Public Function PrintAttachmentsValue() As String
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PrintingKey)
            Return CStr(key.GetValue("Print Attachments", "(none)"))
        End Using
    End Function

    ''' <summary>Runs one step of the module and prints the lines it added and removed.</summary>
    Private Sub Run(ByVal what As String, ByVal action As Action)
        Dim before = Snapshot()
        action()
        CollectJobs()
        Dim after = Snapshot()
        m_out.WriteLine("[{0}]", what)
        For Each line In before.Except(after)
            m_out.WriteLine("  - " & line)
        Next
        For Each line In after.Except(before)
            m_out.WriteLine("  + " & line)
        Next
    End Sub

    Private Sub WatchSpool()
        Do
            Threading.Thread.Sleep(50)
            CollectJobs()
        Loop
    End Sub

    ''' <summary>Prints each new job in the spool with Outlook's "Print Attachments" value at that moment.</summary>
    Private Sub CollectJobs()
        SyncLock m_seen
            For Each f In IO.Directory.GetFiles(PrintSpool.Spool.Folder()).OrderBy(Function(n) n)
                If m_seen.Add(f) Then
                    Jobs.Add(f)
                    m_out.WriteLine("[printed] {0} (Outlook 'Print Attachments' = {1})", IO.Path.GetFileName(f), PrintAttachmentsValue())
                    For Each line In IO.File.ReadAllLines(f).Where(Function(l) l.Trim() <> "")
                        m_out.WriteLine("  " & line.Trim())
                    Next
                End If
            Next
        End SyncLock
    End Sub
End Class

Module Program
    Function Main(ByVal args As String()) As Integer
        Dim out As IO.TextWriter = IO.TextWriter.Synchronized(Console.Out)
        Dim mailFolder As String = If(args.Length > 0, args(0), "mail")
        Dim example As New Host(mailFolder, out)
        Dim echo As Boolean = Console.IsInputRedirected
        Do
            out.Write("> ")
            Dim line As String = Console.ReadLine()
            ' The end of the input quits as "quit" would.
            If line Is Nothing Then line = "quit"
            If echo Then out.WriteLine(line)
            If Not example.Execute(line) Then Exit Do
        Loop
        Return 0
    End Function
End Module
