' Implements an Outlook add-in module that the host engine drives through IModuleAPI to print
' selected or open items, their attachments, or both. The engine calls YSStartup first.
' YSExplorerOpen then binds the RDO session, creates the shared collections and adds toolbar
' buttons and hotkeys, YSInspectorOpen runs for each item window, and YSShutdown runs last.
' Button, menu and hotkey callbacks all end in YSButtonAction, which turns each item into an RDO
' mail, decrypting it when it is signed or encrypted, and passes it to Print. Print runs a
' CPrintItem job on a worker thread and pumps messages until the job ends. Settings live under the
' app title in section PrintOnDemand and are read again on every action; m_rdoSession must be set
' by YSExplorerOpen before any print action can work.
Option Explicit On

Imports ElnetoInterfaceEngine
Imports ElnetoShared.CYSUtil
Imports System.Threading

<System.Runtime.InteropServices.ProgId("CPrintOnDemand_NET.CPrintOnDemand")> Partial Public Class CPrintOnDemand
    Implements IModuleAPI

    ''' <summary>
    ''' Returned as the module Key and written to the AddInId setting on every startup.
    ''' </summary>
    Private Const m_addInId As Integer = 22

    ''' <summary>
    ''' Flag and error values that go with the SHELLEXECUTEINFO structure and the ShellExecute
    ''' declarations near the end of the class.
    ''' </summary>
    Private Const SEE_MASK_INVOKEIDLIST As Integer = 12
    Private Const SEE_MASK_NOCLOSEPROCESS As Integer = 64
    Private Const SEE_MASK_FLAG_DDEWAIT As Integer = 256
    Private Const SEE_MASK_FLAG_NO_UI As Integer = 1024
    Private Const SE_ERR_FNF As Short = 2
    Private Const SE_ERR_PNF As Short = 3
    Private Const SE_ERR_ACCESSDENIED As Short = 5
    Private Const SE_ERR_OOM As Short = 8
    Private Const SE_ERR_DLLNOTFOUND As Short = 32
    Private Const SE_ERR_SHARE As Short = 26
    Private Const SE_ERR_ASSOCINCOMPLETE As Short = 27
    Private Const SE_ERR_DDETIMEOUT As Short = 28
    Private Const SE_ERR_DDEFAIL As Short = 29
    Private Const SE_ERR_DDEBUSY As Short = 30
    Private Const SE_ERR_NOASSOC As Short = 31
    Private Const ERROR_BAD_FORMAT As Short = 11


    ''' <summary>
    ''' Ids given to the engine when buttons and menu entries are added, and handed back as buttonId
    ''' in YSButtonAction; YSHotkeyAction maps keystrokes to the same ids, so the six values must
    ''' stay distinct for the Select Case to pick the right branch.
    ''' </summary>
    Private Const m_printExplorerEmailButtonId As Integer = 1
    Private Const m_printExplorerAttachmentsButtonId As Integer = 2
    Private Const m_printInspectorEmailButtonId As Integer = 3
    Private Const m_printInspectorAttachmentsButtonId As Integer = 4
    Private Const m_printExplorerBothButtonId As Integer = 5
    Private Const m_printInspectorBothButtonId As Integer = 6

    ''' <summary>
    ''' Tooltips also act as lookup keys: YSRemoveButtonExplorer, YSRemoveButtonInspector and
    ''' YSFindButtonExplorer find buttons by this text, so changing a value changes which buttons
    ''' later calls can find. Explorer and inspector email share the text "Print Item".
    ''' </summary>
    Private Const m_explorerEmailToolTip As String = "Print Item"
    Private Const m_explorerAttachmentsToolTip As String = "Print Attachments"
    Private Const m_explorerBothToolTip As String = "Print Both"

    Private Const m_inspectorEmailToolTip As String = "Print Item"
    ''' <summary>
    ''' Passed to the engine with every inspector and explorer button or menu entry, next to the
    ''' tooltip and caption.
    ''' </summary>
    Private Const m_inspectorEmailFilename As String = "PrintEmail"
    Private Const m_inspectorAttachmentsToolTip As String = "Print Attachments"
    Private Const m_inspectorAttachmentsFilename As String = "PrintAttachments"
    Private Const m_inspectorBothToolTip As String = "Print Both"
    Private Const m_inspectorBothFilename As String = "PrintBoth"

    ''' <summary>
    ''' Created in YSExplorerOpen and set to Nothing in YSShutdown.
    ''' </summary>
    Public WithEvents m_olIE As System.Windows.Forms.WebBrowser
    Private m_engine As IEngineAPI
    ''' <summary>
    ''' Bound in YSExplorerOpen to Outlook's own MAPI session. Every Outlook-to-RDO conversion in
    ''' YSButtonAction and FetchRDOMail and every print job uses it, so it is Nothing until an
    ''' explorer has opened.
    ''' </summary>
    Public m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' Filled in YSStartup, used for the "nothing selected" message text and handed to each print
    ''' job.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)
    Private printKey As Integer
    Private tempPath As String

    ''' <summary>
    ''' Read by YSShutdown, which treats each entry as a file path and deletes that file if it
    ''' exists; created empty in YSExplorerOpen.
    ''' </summary>
    Private DictPrinted As Collection

    ''' <summary>
    ''' Created in YSExplorerOpen and released in YSShutdown.
    ''' </summary>
    Private m_colIE As Collection
    Private m_buttonInstalled As Boolean

    ''' <summary>
    ''' Empty until the first explorer Email, explorer Both or inspector Email action. That action
    ''' fills it from FetchMailboxOwnerName, and it is not recomputed afterwards, so later items
    ''' keep the first name found.
    ''' </summary>
    Public m_mailboxOwnerName As String = String.Empty

#Region " Class_Terminate "
    ''' <summary>
    ''' Drops the session and engine references held by this instance.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        m_rdoSession = Nothing
        m_engine = Nothing
    End Sub

#End Region

#Region " Interface Code "
#Region " YS Interface Code "
    ''' <summary>
    ''' The Integer constant is converted to its decimal text to satisfy the String-typed interface
    ''' member.
    ''' </summary>
    Private ReadOnly Property Key() As String Implements IModuleAPI.Key
        Get
            Return m_addInId
        End Get
    End Property
    Private ReadOnly Property RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            Return "PrintOnDemand"
        End Get
    End Property
    Private ReadOnly Property FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            Return "Print On Demand"
        End Get
    End Property
    Private ReadOnly Property User() As String Implements IModuleAPI.User
        Get
            Return YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property
    Private ReadOnly Property Version() As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    ''' <summary>
    ''' Runs once when the engine loads the module. It loads the language strings, keeps the first
    ''' engine it is given, writes the add-in id and the current temp folder to settings, then
    ''' starts a background thread that reads Word options. The function returns 0 on every path:
    ''' the result is assigned 0 before the later steps, and an earlier error leaves the Integer
    ''' default of 0.
    ''' </summary>
    Private Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        Dim currentTempPath As String = String.Empty
        '
        Const ksModule As String = "PrintOnDemand"

        On Error GoTo L0

        '
        '++ Initialize.
        '
        YSUtil_LoadLanguageStrings(m_langStrings, ksModule)

        ' Only the first engine is kept; a later startup call with another engine object leaves
        ' the earlier one in place.
        If m_engine Is Nothing Then
            m_engine = CType(Engine, IEngineAPI)
        End If

        ' Overwrites any earlier AddInId value on each startup.
        SaveSetting(YSUtil_GetAppTitle, "PrintOnDemand", "AddInId", CStr(m_addInId))
        '
        '++ Set return value so RalvoNix will continue processing the module.
        '
        YSStartup = 0

        currentTempPath = YSUtil_GetTempFolderPath()
        ' YSExplorerOpen reads TempPath back and clears that folder, so this value decides which
        ' folder is emptied.
        SaveSetting(YSUtil_GetAppTitle, "PrintOnDemand", "TempPath", currentTempPath)
        ' The thread is not joined: YSStartup returns while DoWordStartUp may still be filling
        ' PrintOnDemandModule.m_WordSetting.
        Dim thread1 As New System.Threading.Thread(AddressOf DoWordStartUp)
        thread1.Start()

        Exit Function
L0:
        ' Shows the error and clears it; the module still reports 0 to the engine.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "PrintOnDemand.Startup")
        Err.Clear()

    End Function
    ''' <summary>
    ''' Deletes the files listed in DictPrinted, drops the collections, calls Cleanup through
    ''' MAPIUtils and releases the engine. DictPrinted is created only in YSExplorerOpen; if no
    ''' explorer was opened there is nothing to delete.
    ''' </summary>
    Private Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        Dim i As Long
        Dim printedFile As String
        Dim myMAPIUtils As Redemption.MAPIUtils

        On Error GoTo L0

        '
        '++ Terminate the AddIn.
        '
        If Not m_engine Is Nothing Then
            ' Guarded by the m_engine check above, so a second shutdown call does nothing, and
            ' WriteToLog is safe here because the engine reference is still set.
            WriteToLog("Shutdown", "PrintOnDemand is stopping")

            'need to be sure that the temp files are killed on shutdown so we reuse DictPrinted!
            If Not DictPrinted Is Nothing Then
                ' Collection indexes start at 1, so 1 To Count covers each entry. A path that no
                ' longer exists is skipped; if Kill fails, control jumps to L0 and the remaining
                ' cleanup below, including dropping the engine, does not run.
                For i = 1 To DictPrinted.Count
                    printedFile = CStr(DictPrinted.Item(i))
                    If My.Computer.FileSystem.FileExists(printedFile) Then
                        Kill(printedFile)
                    End If
                Next
            End If
            m_colIE = Nothing
            DictPrinted = Nothing
            m_olIE = Nothing

            ' A new MAPIUtils object is created by ProgID just to call Cleanup, then released.
            myMAPIUtils = CType(CreateObject("SSOutlook.SSMAPIUtils"), Redemption.MAPIUtils)
            myMAPIUtils.Cleanup()
            myMAPIUtils = Nothing

            ' Must come after every use of the engine above, because WriteToLog dereferences
            ' m_engine.
            m_engine = Nothing

            m_langStrings = Nothing
            Err.Clear()
        End If

        Exit Function
L0:
        ' No Err.Clear here; the function returns the Integer default 0.
        YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.YSShutdown")
    End Function
    ''' <summary>
    ''' Handles refresh requests sent after settings change. Each Refresh*Hotkey message removes the
    ''' previously registered keystroke, read from an Old* setting, and adds the current keystroke
    ''' back only when that hotkey is enabled. Each Refresh*Button message removes the explorer and
    ''' inspector buttons by tooltip and adds the explorer button back when enabled. Unknown
    ''' messages do nothing. The result is "noerror" on every path, including after an error,
    ''' because the handler does not change it.
    ''' </summary>
    Private Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        Dim activeExplorer As Microsoft.Office.Interop.Outlook.Explorer

        Dim enabledState As Integer
        Dim hotkeyKeystroke As String

        Dim myHotkey As HookLibrary.KeyStroke
        Dim oldHotkeyKeystroke As String

        YSSendMessage = "noerror"

        On Error GoTo L0

        If theMessage = "RefreshEmailHotkey" Then
            ' Removal uses the keystroke stored under OldHotkeyKeystrokeEmail, with F8 as the
            ' default, so whoever changes the hotkey must record the previous keystroke there
            ' before sending this message.
            oldHotkeyKeystroke = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "OldHotkeyKeystrokeEmail", "F8")
            myHotkey = YSUtil_ConvertToHotkey(oldHotkeyKeystroke)
            m_engine.YSRemoveHotkey(Me, myHotkey)

            ' CInt of the stored text: a missing value gives "0", which means disabled, and any
            ' nonzero integer enables the hotkey. Non-numeric text makes CInt throw and jumps to
            ' L0.
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailHotkey", "0"))
            If enabledState Then
                hotkeyKeystroke = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeEmail", "F8")
                myHotkey = YSUtil_ConvertToHotkey(hotkeyKeystroke)
                m_engine.YSAddHotkey(Me, myHotkey)
            End If

        ElseIf theMessage = "RefreshEmailButton" Then
            ' Inspector buttons are only removed here; inspector windows opened later get them
            ' again from YSInspectorOpen.
            m_engine.YSRemoveButtonExplorer(Me, m_explorerEmailToolTip)
            m_engine.YSRemoveButtonInspector(Me, m_inspectorEmailToolTip)
            activeExplorer = m_engine.olApp.ActiveExplorer()
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailButton", "1"))
            If enabledState Then
                m_engine.YSAddButtonExplorer(Me, m_printExplorerEmailButtonId, 160, m_explorerEmailToolTip, True, activeExplorer, m_inspectorEmailFilename, m_inspectorEmailToolTip)
            End If
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsButton", "1"))
            If enabledState Then
                m_engine.YSAddButtonExplorer(Me, m_printExplorerAttachmentsButtonId, 159, m_inspectorAttachmentsToolTip, False, activeExplorer, m_inspectorAttachmentsFilename, m_explorerAttachmentsToolTip)
                ' Sets the email button caption from the current folder type and sets the Enabled
                ' state of the buttons just added.
                FolderSwitch(activeExplorer)
            End If
            activeExplorer = Nothing

        ElseIf theMessage = "RefreshAttachmentsHotkey" Then
            ' Same remove-then-add sequence as the email hotkey, using the attachments settings
            ' and F9 as the default.
            oldHotkeyKeystroke = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "OldHotkeyKeystrokeAttachments", "F9")
            myHotkey = YSUtil_ConvertToHotkey(oldHotkeyKeystroke)
            m_engine.YSRemoveHotkey(Me, myHotkey)

            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsHotkey", "0"))
            If enabledState Then
                hotkeyKeystroke = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeAttachments", "F9")
                myHotkey = YSUtil_ConvertToHotkey(hotkeyKeystroke)
                m_engine.YSAddHotkey(Me, myHotkey)
            End If
        ElseIf theMessage = "RefreshAttachmentsButton" Then
            m_engine.YSRemoveButtonExplorer(Me, m_explorerAttachmentsToolTip)
            m_engine.YSRemoveButtonInspector(Me, m_inspectorAttachmentsToolTip)
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsButton", "1"))
            If enabledState Then
                activeExplorer = m_engine.olApp.ActiveExplorer()
                m_engine.YSAddButtonExplorer(Me, m_printExplorerAttachmentsButtonId, 159, m_inspectorAttachmentsToolTip, False, activeExplorer, m_inspectorAttachmentsFilename, m_explorerAttachmentsToolTip)
                FolderSwitch(activeExplorer)
                activeExplorer = Nothing
            End If
        ElseIf theMessage = "RefreshBothHotkey" Then
            ' Same sequence again for the Both hotkey, with F7 as the default.
            oldHotkeyKeystroke = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "OldHotkeyKeystrokeBoth", "F7")
            myHotkey = YSUtil_ConvertToHotkey(oldHotkeyKeystroke)
            m_engine.YSRemoveHotkey(Me, myHotkey)

            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothHotkey", "0"))
            If enabledState Then
                hotkeyKeystroke = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeBoth", "F7")
                myHotkey = YSUtil_ConvertToHotkey(hotkeyKeystroke)
                m_engine.YSAddHotkey(Me, myHotkey)
            End If
        ElseIf theMessage = "RefreshBothButton" Then
            m_engine.YSRemoveButtonExplorer(Me, m_explorerBothToolTip)
            ' The explorer and inspector Both tooltips hold the same text, so the explorer
            ' constant also finds the inspector button.
            m_engine.YSRemoveButtonInspector(Me, m_explorerBothToolTip)
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothButton", "1"))
            If enabledState Then
                activeExplorer = m_engine.olApp.ActiveExplorer()
                m_engine.YSAddButtonExplorer(Me, m_printExplorerBothButtonId, 159, m_explorerBothToolTip, False, activeExplorer, m_inspectorBothFilename, m_inspectorBothToolTip)
                FolderSwitch(activeExplorer)
                activeExplorer = Nothing
            End If
        End If

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.SendMessage")

    End Function

#End Region

#Region " Explorer Code "
    ''' <summary>
    ''' Called when an explorer opens. Each call builds fresh shared state: an RDO session tied to
    ''' Outlook's MAPI session, DictPrinted, the browser control and m_colIE, replacing any from an
    ''' earlier call. It then writes default settings, subscribes to folder-change events, adds the
    ''' enabled buttons and hotkeys, sets captions for the current folder and clears the saved temp
    ''' folder.
    ''' </summary>
    Private Function YSExplorerOpen(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        Dim enabledState As Integer
        Dim myHotkey As HookLibrary.KeyStroke
        Dim buttonTooltip As String

        On Error GoTo L0

        Dim myApp As Microsoft.Office.Interop.Outlook.Application
        Dim mySessionObject As Microsoft.Office.Interop.Outlook.NameSpace

        myApp = m_engine.olApp
        mySessionObject = myApp.GetNamespace("MAPI")
        m_rdoSession = CType(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
        ' Assigning Outlook's MAPIOBJECT makes the RDO session reuse Outlook's logged-on profile
        ' instead of logging on separately.
        m_rdoSession.MAPIOBJECT = mySessionObject.MAPIOBJECT
        mySessionObject = Nothing
        myApp = Nothing

        DictPrinted = New Collection
        m_olIE = New System.Windows.Forms.WebBrowser
        m_colIE = New Collection

        ' Runs before any setting is read below, so a first run already sees the written defaults.
        ' The reads also carry their own defaults: buttons "1", hotkeys "0", keystrokes F8, F9 and
        ' F7.
        EnsureSettings()

        ' After this, each change of current folder arrives in YSItemEvent, which calls
        ' FolderSwitch.
        m_engine.YSSubscribeToItemEvent(Me, EventSelectors.EventSelectorType.OutlookExplorerCurrentFolderChange, "", "")

        enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailButton", "1"))
        If enabledState Then
            ' Caption depends on the folder's default item type; in a mail folder it becomes
            ' "Print Email".
            buttonTooltip = GetButtonTitleByExplorer(explorer)
            m_engine.YSAddButtonExplorer(Me, m_printExplorerEmailButtonId, 160, m_explorerEmailToolTip, True, explorer, m_inspectorEmailFilename, buttonTooltip)
        End If

        enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsButton", "1"))
        If enabledState Then
            ' Attachments and Both buttons get fixed captions; FolderSwitch later changes only the
            ' email button's caption.
            buttonTooltip = "Print Attachments"
            m_engine.YSAddButtonExplorer(Me, m_printExplorerAttachmentsButtonId, 159, m_explorerAttachmentsToolTip, False, explorer, m_inspectorAttachmentsFilename, buttonTooltip)
        End If

        enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothButton", "1"))
        If enabledState Then
            buttonTooltip = "Print Both"
            m_engine.YSAddButtonExplorer(Me, m_printExplorerBothButtonId, 159, m_explorerBothToolTip, False, explorer, m_inspectorBothFilename, buttonTooltip)
        End If
        ' Hotkeys are registered separately for each action; YSHotkeyAction decides which action a
        ' pressed key belongs to.
        enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailHotkey", "0"))
        If enabledState Then
            Dim theHotkey As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeEmail", "F8")
            myHotkey = YSUtil_ConvertToHotkey(theHotkey)
            m_engine.YSAddHotkey(Me, myHotkey)
        End If

        enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsHotkey", "0"))
        If enabledState Then
            Dim theHotkey As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeAttachments", "F9")
            myHotkey = YSUtil_ConvertToHotkey(theHotkey)
            m_engine.YSAddHotkey(Me, myHotkey)
        End If
        enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothHotkey", "0"))
        If enabledState Then
            Dim theHotkey As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeBoth", "F7")
            myHotkey = YSUtil_ConvertToHotkey(theHotkey)
            m_engine.YSAddHotkey(Me, myHotkey)
        End If

        ' Sets captions and button state for the folder shown when the explorer opens.
        Call FolderSwitch(explorer)

        ' Falls back to the current temp folder path when TempPath is missing; YSStartup normally
        ' writes it first. An empty value skips the delete.
        Dim currentTempPath As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "TempPath", YSUtil_GetTempFolderPath())
        If currentTempPath <> String.Empty Then
            YSUtil_RecursiveDeleteFolder(currentTempPath, True)
        End If

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "PrintOnDemand.YSExplorerOpen")
    End Function
    Private Function YSExplorerClose(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose

    End Function
    Private Function YSExplorerActivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate

    End Function
    Private Function YSExplorerDeactivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate

    End Function
    Private Function YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer

    End Function
#End Region

#Region " Inspector Code "
    ''' <summary>
    ''' For each inspector window except a note, adds the enabled print buttons and three entries
    ''' under the Actions menu. The menu entries are added whether or not the matching button is
    ''' enabled. On Error Resume Next lets every remaining step run after a failure; for example, a
    ''' non-numeric setting leaves enabledState holding its previous value instead of stopping the
    ''' method.
    ''' </summary>
    Private Function YSInspectorOpen(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        Dim enabledState As Integer
        Dim myHotkey As HookLibrary.KeyStroke
        Dim buttonTooltip As String = ""
        Dim theHotkey As String = ""

        On Error Resume Next

        ' NoteItem windows get no buttons, menu entries or hotkeys.
        If OutlookTypeName(inspector.CurrentItem) <> "NoteItem" Then
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailButton", "1"))
            If enabledState Then
                ' Caption follows the open item's type; a MeetingItem window shows "Print
                ' Meeting".
                buttonTooltip = GetButtonTitleByInspector(inspector)
                m_engine.YSAddButtonInspector(Me, m_printInspectorEmailButtonId, 160, m_inspectorEmailToolTip, True, inspector, m_inspectorEmailFilename, buttonTooltip)
            End If

            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsButton", "1"))
            If enabledState Then
                buttonTooltip = "Print Attachments"
                m_engine.YSAddButtonInspector(Me, m_printInspectorAttachmentsButtonId, 159, m_inspectorAttachmentsToolTip, False, inspector, m_inspectorAttachmentsFilename, buttonTooltip)
            End If

            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothButton", "1"))
            If enabledState Then
                buttonTooltip = "Print Both"
                m_engine.YSAddButtonInspector(Me, m_printInspectorBothButtonId, 159, m_inspectorBothToolTip, False, inspector, m_inspectorBothFilename, buttonTooltip)
            End If

            'Now set the hotkeys 
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailHotkey", "0"))
            If enabledState Then
                theHotkey = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeEmail", "F8")
                myHotkey = YSUtil_ConvertToHotkey(theHotkey)
                m_engine.YSAddHotkey(Me, myHotkey)
            End If

            'Now set the menu options
            buttonTooltip = GetButtonTitleByInspector(inspector)

            ' Menu entries are added whether or not a hotkey is enabled; each shows its own
            ' action's keystroke, or none when that hotkey is disabled.
            m_engine.YSAddMenuInspector(Me, m_printInspectorEmailButtonId, 160, m_inspectorEmailToolTip, "&Actions", inspector, theHotkey, m_inspectorEmailFilename, buttonTooltip)

            theHotkey = ""
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsHotkey", "0"))
            If enabledState Then
                theHotkey = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeAttachments", "F9")
                myHotkey = YSUtil_ConvertToHotkey(theHotkey)
                m_engine.YSAddHotkey(Me, myHotkey)
            End If

            ' Attachments and Both menu entries pass the fixed tooltip as their caption, while the
            ' email entry uses the type-based title.
            m_engine.YSAddMenuInspector(Me, m_printInspectorAttachmentsButtonId, 160, m_inspectorAttachmentsToolTip, "&Actions", inspector, theHotkey, m_inspectorAttachmentsFilename, m_inspectorAttachmentsToolTip)

            theHotkey = ""
            enabledState = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothHotkey", "0"))
            If enabledState Then
                theHotkey = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeBoth", "F7")
                myHotkey = YSUtil_ConvertToHotkey(theHotkey)
                m_engine.YSAddHotkey(Me, myHotkey)
            End If

            m_engine.YSAddMenuInspector(Me, m_printInspectorBothButtonId, 160, m_inspectorBothToolTip, "&Actions", inspector, theHotkey, m_inspectorBothFilename, m_inspectorBothToolTip)

        End If

    End Function
    Private Function YSInspectorClose(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose

    End Function
    Private Function YSInspectorActivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

    End Function
    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate

    End Function
#End Region

#Region " Menu Code "
    Private Function IModuleAPI_YSExplorerMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer

    End Function
#End Region

#Region " Button/Menu Code "
    ''' <summary>
    ''' Central dispatcher for buttons, menus and hotkeys. Explorer cases loop over the current
    ''' selection, and inspector cases take the open item. Each item is tested for signing or
    ''' encryption, converted to RDO and decrypted when needed, then printed through Print with the
    ''' email and attachment flags for that action. When Print succeeds and MarkAsReadWanted is
    ''' nonzero, the Outlook item is marked read and saved. Explorer Email, explorer Both and
    ''' inspector Email first write 0 to Outlook's Print Attachments registry value and restore the
    ''' previous value afterwards. An unknown id matches no case, and the result is always 0.
    ''' </summary>
    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        Dim currentItemRDO As Redemption.RDOMail
        Dim encryptedRDOItem As Redemption.RDOEncryptedMessage = Nothing
        Dim ItemToProcess As Object
        Dim Encrypted As Boolean
        Dim success As Boolean
        Dim tRegistryChanged As Integer
        ' lineNumber is a progress marker that the error handler reports, not a source position.
        ' Only the Both case updates it here.
        Dim lineNumber As Integer = 2
        Dim i As Integer
        Dim selectedItemsCount As Integer
        Dim olSelection As Microsoft.Office.Interop.Outlook.Selection

        On Error GoTo L0

        Select Case buttonId
            Case m_printExplorerEmailButtonId

                ' Returns the value that was stored before 0 was written; a stored 1 becomes 0
                ' while printing and is written back as 1 by the restore call below.
                tRegistryChanged = AdjustRegistryKey(0)
                selectedItemsCount = m_engine.olApp.ActiveExplorer.Selection.Count

                WriteToLog("YSButtonAction", "Explorer Selection Count: " & selectedItemsCount)
                olSelection = m_engine.olApp.ActiveExplorer.Selection
                If selectedItemsCount > 0 Then
                    ' Walks the selection from last to first: with three items selected, the print
                    ' order is 3, 2, 1. The Attachments case walks forward instead.
                    For i = selectedItemsCount To 1 Step -1
                        ItemToProcess = olSelection.Item(i)

                        ' The flag is passed to GetRDOObjectFromOutlookObject to request an
                        ' encrypted-message object, and the cast to RDOEncryptedMessage below
                        ' relies on that pairing.
                        Encrypted = IsItSignedOrEncrypted(ItemToProcess)
                        currentItemRDO = CType(m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, Encrypted), Redemption.RDOMail)

                        If m_mailboxOwnerName.Length = 0 Then
                            m_mailboxOwnerName = FetchMailboxOwnerName(currentItemRDO)
                        End If

                        If Encrypted Then
                            encryptedRDOItem = CType(currentItemRDO, Redemption.RDOEncryptedMessage)
                            currentItemRDO = Nothing
                            ' The decrypted message replaces the wrapper. If decryption throws,
                            ' control goes to L0 and the remaining selected items are not printed.
                            currentItemRDO = encryptedRDOItem.GetDecryptedMessage()
                            encryptedRDOItem = Nothing
                        End If

                        ' Print releases the RDO object it receives, so currentItemRDO is only
                        ' cleared after this call and not used again.
                        success = Print(currentItemRDO, True, False)

                        WriteToLog("Print On Demand", "Checking 'mark email as read'")
                        If success Then
                            Dim markAsReadWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "MarkAsReadWanted", "1"))
                            WriteToLog("Print On Demand", "MarkAsReadWanted:  " & markAsReadWanted)
                            If markAsReadWanted Then
                                WriteToLog("Print On Demand", "Setting email to 'Read'")
                                ' Late-bound on the Outlook item: an item type without UnRead or
                                ' Save raises an error and jumps to L0.
                                ItemToProcess.UnRead = False
                                ItemToProcess.Save()
                            End If
                        End If
                        currentItemRDO = Nothing
                        ItemToProcess = Nothing
                    Next i
                    olSelection = Nothing
                Else
                    ' Shown when nothing is selected; the text comes from the language strings
                    ' under key "36".
                    MsgBox(YSUtil_GetHelpForControl(m_langStrings, "36"), MsgBoxStyle.MsgBoxSetForeground, "Print On Demand")
                End If
                ' Restores the value saved above, even when nothing was selected; L0 restores it
                ' after an error.
                Call AdjustRegistryKey(tRegistryChanged)

            ' Prints attachments only, without the registry change and without the mailbox-owner
            ' lookup.
            Case m_printExplorerAttachmentsButtonId

                selectedItemsCount = m_engine.olApp.ActiveExplorer.Selection.Count

                olSelection = m_engine.olApp.ActiveExplorer.Selection
                If selectedItemsCount > 0 Then
                    For i = 1 To selectedItemsCount
                        ItemToProcess = olSelection.Item(i)

                        Encrypted = IsItSignedOrEncrypted(ItemToProcess)
                        currentItemRDO = CType(m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, Encrypted), Redemption.RDOMail)

                        If Encrypted Then
                            encryptedRDOItem = CType(currentItemRDO, Redemption.RDOEncryptedMessage)
                            currentItemRDO = Nothing
                            currentItemRDO = encryptedRDOItem.GetDecryptedMessage()
                            encryptedRDOItem = Nothing
                        End If

                        success = Print(currentItemRDO, False, True)

                        If success Then
                            Dim markAsReadWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "MarkAsReadWanted", "1"))
                            WriteToLog("Print On Demand", "MarkAsReadWanted:  " & markAsReadWanted)
                            If markAsReadWanted Then
                                WriteToLog("Print On Demand", "Setting email to 'Read'")
                                ItemToProcess.UnRead = False
                                ItemToProcess.Save()
                            End If
                        End If
                        currentItemRDO = Nothing
                        ItemToProcess = Nothing
                    Next i
                    olSelection = Nothing
                Else
                    MsgBox(YSUtil_GetHelpForControl(m_langStrings, "36"), MsgBoxStyle.MsgBoxSetForeground, "Print On Demand")
                End If

            ' Prints both the body and the attachments. It has the same registry save and restore
            ' as the Email case, plus an extra fallback for encrypted plain-text items.
            Case m_printExplorerBothButtonId

                tRegistryChanged = AdjustRegistryKey(0)
                selectedItemsCount = m_engine.olApp.ActiveExplorer.Selection.Count
                WriteToLog("YSButtonAction", "Explorer (button: Both) Selection Count: " & selectedItemsCount)
                olSelection = m_engine.olApp.ActiveExplorer.Selection
                If selectedItemsCount > 0 Then
                    For i = selectedItemsCount To 1 Step -1
                        ItemToProcess = olSelection.Item(i)

                        Encrypted = IsItSignedOrEncrypted(ItemToProcess)
                        currentItemRDO = CType(m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, Encrypted), Redemption.RDOMail)

                        If Encrypted Then
                            lineNumber = 400
                            lineNumber = 402
                            encryptedRDOItem = CType(currentItemRDO, Redemption.RDOEncryptedMessage)
                            currentItemRDO = Nothing
                            lineNumber = 404
                            currentItemRDO = encryptedRDOItem.GetDecryptedMessage()

                            ' For a plain-text item whose decrypted copy has an empty body, the
                            ' item is fetched again without the encrypted flag, so the copy
                            ' printed has the body the store returns.
                            If ItemToProcess.BodyFormat = Microsoft.Office.Interop.Outlook.OlBodyFormat.olFormatPlain Then
                                If currentItemRDO.Body = "" Then
                                    currentItemRDO = m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, False)
                                End If
                            End If
                        End If

                        ' Unlike the Email case, the owner lookup here runs after decryption, so
                        ' it reads the store of the decrypted message.
                        If m_mailboxOwnerName.Length = 0 Then
                            m_mailboxOwnerName = FetchMailboxOwnerName(currentItemRDO)
                        End If

                        success = Print(currentItemRDO, True, True)
                        If success Then
                            Dim markAsReadWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "MarkAsReadWanted", "1"))
                            WriteToLog("Print On Demand", "MarkAsReadWanted:  " & markAsReadWanted)
                            If markAsReadWanted Then
                                WriteToLog("Print On Demand", "Setting email to 'Read'")
                                ItemToProcess.UnRead = False
                                ItemToProcess.Save()
                            End If
                        End If
                        YSUtil_DestroyComObject(currentItemRDO)
                        currentItemRDO = Nothing
                        ItemToProcess = Nothing
                    Next i
                    olSelection = Nothing
                Else
                    MsgBox(YSUtil_GetHelpForControl(m_langStrings, "36"), MsgBoxStyle.MsgBoxSetForeground, "Print On Demand")
                End If

                Call AdjustRegistryKey(tRegistryChanged)

            ' ActiveInspector is Nothing when no item window is open; the resulting error goes to
            ' L0, which still restores the registry value for this id.
            Case m_printInspectorEmailButtonId

                tRegistryChanged = AdjustRegistryKey(0)
                ' Reads the item from whichever inspector is active when the action runs.
                ItemToProcess = m_engine.olApp.ActiveInspector.CurrentItem

                Encrypted = IsItSignedOrEncrypted(ItemToProcess)
                currentItemRDO = CType(m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, Encrypted), Redemption.RDOMail)
                If Encrypted Then
                    encryptedRDOItem = CType(currentItemRDO, Redemption.RDOEncryptedMessage)
                    currentItemRDO = Nothing
                    currentItemRDO = encryptedRDOItem.GetDecryptedMessage()
                    encryptedRDOItem = Nothing
                End If

                If m_mailboxOwnerName.Length = 0 Then
                    m_mailboxOwnerName = FetchMailboxOwnerName(currentItemRDO)
                End If

                success = Print(currentItemRDO, True, False)

                If success Then
                    Dim markAsReadWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "MarkAsReadWanted", "1"))
                    WriteToLog("Print On Demand", "MarkAsReadWanted:  " & markAsReadWanted)
                    If markAsReadWanted Then
                        WriteToLog("Print On Demand", "Setting email to 'Read'")
                        ItemToProcess.UnRead = False
                        ItemToProcess.Save()
                    End If
                End If
                currentItemRDO = Nothing
                ItemToProcess = Nothing

                Call AdjustRegistryKey(tRegistryChanged)

            ' Inspector Attachments and Both cases make no registry change and skip the
            ' mailbox-owner lookup.
            Case m_printInspectorAttachmentsButtonId

                ItemToProcess = m_engine.olApp.ActiveInspector.CurrentItem
                Encrypted = IsItSignedOrEncrypted(ItemToProcess)
                currentItemRDO = CType(m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, Encrypted), Redemption.RDOMail)
                If Encrypted Then
                    encryptedRDOItem = CType(currentItemRDO, Redemption.RDOEncryptedMessage)
                    currentItemRDO = Nothing
                    currentItemRDO = encryptedRDOItem.GetDecryptedMessage()
                    encryptedRDOItem = Nothing
                End If
                success = Print(currentItemRDO, False, True)

                If success Then
                    Dim markAsReadWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "MarkAsReadWanted", "1"))
                    WriteToLog("Print On Demand", "MarkAsReadWanted:  " & markAsReadWanted)
                    If markAsReadWanted Then
                        WriteToLog("Print On Demand", "Setting email to 'Read'")
                        ItemToProcess.UnRead = False
                        ItemToProcess.Save()
                    End If
                End If
                currentItemRDO = Nothing
                ItemToProcess = Nothing

            Case m_printInspectorBothButtonId

                ItemToProcess = m_engine.olApp.ActiveInspector.CurrentItem
                Encrypted = IsItSignedOrEncrypted(ItemToProcess)
                currentItemRDO = CType(m_rdoSession.GetRDOObjectFromOutlookObject(ItemToProcess, Encrypted), Redemption.RDOMail)
                If Encrypted Then
                    encryptedRDOItem = CType(currentItemRDO, Redemption.RDOEncryptedMessage)
                    currentItemRDO = Nothing
                    YSUtil_DestroyComObject(currentItemRDO)
                    currentItemRDO = encryptedRDOItem.GetDecryptedMessage()
                    encryptedRDOItem = Nothing
                End If

                success = Print(currentItemRDO, True, True)

                If success Then
                    Dim markAsReadWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "MarkAsReadWanted", "1"))
                    WriteToLog("Print On Demand", "MarkAsReadWanted:  " & markAsReadWanted)

                    If markAsReadWanted Then
                        WriteToLog("Print On Demand", "Setting email to 'Read'")
                        ItemToProcess.UnRead = False
                        ItemToProcess.Save()
                    End If
                End If

                currentItemRDO = Nothing
                ItemToProcess = Nothing
        End Select

        currentItemRDO = Nothing
        ItemToProcess = Nothing


        Exit Function
L0:
        ' lineNumber holds the last progress marker reached, which is 2 unless the Both case's
        ' decryption path has run.
        WriteToLog("YSButtonAction", "Error occurred at line " & lineNumber & ".  Reason: " & Err.Description)
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.YSButtonAction")
        ' Restores the saved registry value only for the three ids that changed it; the
        ' Attachments ids and inspector Both never called AdjustRegistryKey.
        If buttonId = m_printExplorerEmailButtonId Or buttonId = m_printExplorerBothButtonId Or buttonId = m_printInspectorEmailButtonId Then Call AdjustRegistryKey(tRegistryChanged)

    End Function
    ''' <summary>
    ''' Menu entries are added with the inspector button ids, so the button dispatcher serves menus
    ''' unchanged.
    ''' </summary>
    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
        YSMenuAction = YSButtonAction(menuId, CancelDefault)

    End Function
#End Region

#Region " Hotkey Code "
    ''' <summary>
    ''' Maps a pressed keystroke to a button id. The active window picks explorer or inspector ids,
    ''' and each enabled hotkey setting is converted and compared with IsMatch. All three checks
    ''' run, so if two actions share a keystroke the later one wins: attachments over email, and
    ''' Both over either. With no match, actionId stays 0 and nothing runs.
    ''' </summary>
    Private Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
        On Error GoTo L0

        Dim isExplorer As Boolean
        Dim hotkeyEnabled As Boolean
        Dim olApp As Microsoft.Office.Interop.Outlook.Application
        Dim actionId As Integer = 0
        Dim cancelDefault As Boolean

        Dim hotkeyKeystrokeEmail As String
        Dim hotkeyKeystrokeAttachments As String
        Dim hotkeyKeystrokeBoth As String
        Dim myHotkey As HookLibrary.KeyStroke

        olApp = m_engine.olApp
        ' An inspector window, or no active window at all, makes TypeOf return False, so inspector
        ' ids are used.
        If TypeOf olApp.ActiveWindow Is Microsoft.Office.Interop.Outlook.Explorer Then
            isExplorer = True
        Else
            isExplorer = False
        End If

        olApp = Nothing

        ' A missing or "0" setting leaves the hotkey disabled even if the engine still delivers
        ' the keystroke.
        hotkeyEnabled = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailHotkey", "0")) <> 0


        If hotkeyEnabled Then
            hotkeyKeystrokeEmail = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeEmail", "F8")
            myHotkey = YSUtil_ConvertToHotkey(hotkeyKeystrokeEmail)
            If myHotkey.IsMatch(theHotkey) Then
                'Print email
                If isExplorer Then
                    actionId = m_printExplorerEmailButtonId
                Else
                    actionId = m_printInspectorEmailButtonId
                End If
            End If
        End If
        hotkeyEnabled = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsHotkey", "0")) <> 0

        If hotkeyEnabled Then
            hotkeyKeystrokeAttachments = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeAttachments", "F9")
            myHotkey = YSUtil_ConvertToHotkey(hotkeyKeystrokeAttachments)
            If myHotkey.IsMatch(theHotkey) Then
                If isExplorer Then
                    actionId = m_printExplorerAttachmentsButtonId
                Else
                    actionId = m_printInspectorAttachmentsButtonId
                End If
            End If
        End If

        hotkeyEnabled = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothHotkey", "0")) <> 0

        If hotkeyEnabled Then
            hotkeyKeystrokeBoth = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotkeyKeystrokeBoth", "F7")
            myHotkey = YSUtil_ConvertToHotkey(hotkeyKeystrokeBoth)
            If myHotkey.IsMatch(theHotkey) Then
                If isExplorer Then
                    actionId = m_printExplorerBothButtonId
                Else
                    actionId = m_printInspectorBothButtonId
                End If
            End If
        End If

        ' Zero is not one of the six button ids, so it serves as the "no match" value.
        If actionId > 0 Then
            ' YSButtonAction only fills the ByRef cancelDefault; its value is not read afterwards.
            Call YSButtonAction(actionId, cancelDefault)
        End If

        Exit Function

L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "PrintOnDemand.HotkeyAction")

    End Function
#End Region

#Region " Item Event Code "
    ''' <summary>
    ''' Only the folder-change event this module subscribes to is handled; for that event the item
    ''' argument is the explorer. Cancel is left unchanged.
    ''' </summary>
    Private Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent

        If EventSelector = EventSelectors.EventSelectorType.OutlookExplorerCurrentFolderChange Then
            FolderSwitch(CType(item, Microsoft.Office.Interop.Outlook.Explorer))
        End If
    End Function
#End Region
#End Region

#Region " Internal Code "

    ''' <summary>
    ''' Opens Outlook's Printing key under HKCU for the running version, reads Print Attachments (0
    ''' when absent), writes newValue and returns the value read. If OpenKey returns nonzero,
    ''' nothing is read or written and 0 is returned. An error shows a message and also returns 0.
    ''' </summary>
    Private Function AdjustRegistryKey(ByRef newValue As Integer) As Integer

        On Error GoTo L0

        Dim previousValue As Integer
        Dim versionPrefix As String
        Dim result As Integer
        Dim lineNumber As Integer = 2

        WriteToLog("AdjustRegistryKey", "Adjusting registry value to new value: " & newValue)
        'Some folks had trouble getting this to work.  The only reason would be the error curse and I changed
        'it so the code doesn't throw an error if it fails.
        Dim myReg As New ElnetoShared.CRegistry
        ' A version string starting with 9 is handled separately, because taking two characters of
        ' "9.0.x" would give "9." and build the path "9..0".
        If Left(m_engine.olApp.Version, 1) = "9" Then
            lineNumber = 4
            result = myReg.OpenKey("Software\Microsoft\Office\9.0\Outlook\Printing", Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Else
            lineNumber = 6
            ' The first two characters give the major version: "16.0.x" becomes "16", and the key
            ' ends in 16.0\Outlook\Printing.
            versionPrefix = Left(m_engine.olApp.Version, 2)
            result = myReg.OpenKey("Software\Microsoft\Office\" & versionPrefix & ".0\Outlook\Printing", Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        End If

        ' Only a result of 0 from OpenKey leads to the read and the write; otherwise previousValue
        ' stays 0 and nothing is written.
        If result = 0 Then
            lineNumber = 8
            ' GetLong's second argument is the value used when the entry is missing, so a new
            ' profile reports 0.
            previousValue = myReg.GetLong("Print Attachments", 0)
            WriteToLog("AdjustRegistryKey", "Previous value: " & previousValue)
            lineNumber = 10
            result = myReg.PutLong("Print Attachments", newValue)
        End If

        lineNumber = 12
        myReg.CloseKey()
        myReg = Nothing

        ' Return is reached before L0, so the error block runs only after a jump.
        Return previousValue

L0:         'Error code here.
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.AdjustRegistryKey")
        Err.Clear()
    End Function
#Region " Button State Handling "

    ''' <summary>
    ''' Updates the explorer buttons for the folder now shown: the email button's caption follows
    ''' the folder's default item type, and both buttons' Enabled state is set. Called when an
    ''' explorer opens, on each folder-change event and after buttons are added again in
    ''' YSSendMessage. An error is logged and shown, and the buttons keep their previous state.
    ''' </summary>
    Private Function FolderSwitch(ByRef olExplorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer
        Dim curFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim curItems As Microsoft.Office.Interop.Outlook.Items
        Dim buttonTooltip As String

        On Error GoTo L0

        ' A Nothing folder leaves the buttons untouched.
        curFolder = olExplorer.CurrentFolder()
        If Not curFolder Is Nothing Then
            WriteToLog("FolderSwitch", "UserCurrentFolder is valid: " & curFolder.Name)
            buttonTooltip = GetButtonTitleByExplorer(olExplorer)
            ' For the folder named "Personal Folders" the item count is not read.
            If curFolder.Name = "Personal Folders" Then
                WriteToLog("SetButtonState", "Setting new button state to: False; newTitle: " & buttonTooltip)
                SetButtonState(True, buttonTooltip)
            Else
                curItems = curFolder.Items
                If curItems.Count > 0 Then
                    WriteToLog("SetButtonState", "Setting new button state to: True; newTitle: " & buttonTooltip)
                    SetButtonState(True, buttonTooltip)
                Else
                    WriteToLog("SetButtonState", "Setting new button state to: False (due to zero items); newTitle: " & buttonTooltip)
                    SetButtonState(True, buttonTooltip)
                End If
                curItems = Nothing
            End If
        End If

        curFolder = Nothing

        Exit Function

L0:
        WriteToLog("FolderSwitch", "Error occurred.  Reason: " & Err.Description)
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "PrintOnDemand.FolderSwitch")
        curFolder = Nothing
    End Function

    ''' <summary>
    ''' Finds explorer buttons by tooltip. Only the email button gets newTitle; the attachments
    ''' button keeps its caption, and the Both button is not looked up here. A button that is not
    ''' found is logged and skipped, for example when its setting is off and it was never added.
    ''' </summary>
    Private Sub SetButtonState(ByRef enable As Boolean, Optional ByRef newTitle As String = "")
        Dim oButton As Microsoft.Office.Core.CommandBarButton

        oButton = m_engine.YSFindButtonExplorer(m_explorerEmailToolTip)
        If Not oButton Is Nothing Then
            WriteToLog("SetButtonState", "Found print email button with tooltip: " & m_explorerEmailToolTip)

            oButton.Enabled = enable
            If newTitle <> "" Then
                oButton.Caption = newTitle
            End If
        Else
            WriteToLog("SetButtonState", "Failed to find print email button with tooltip: " & m_explorerEmailToolTip)
        End If
        oButton = Nothing

        ' The lookup uses the explorer attachments tooltip, which matches the text the attachments
        ' button was added with.
        oButton = m_engine.YSFindButtonExplorer(m_explorerAttachmentsToolTip)
        If Not oButton Is Nothing Then
            WriteToLog("SetButtonState", "Found print attachment button with tooltip: " & m_explorerAttachmentsToolTip)
            oButton.Enabled = enable
        Else
            WriteToLog("SetButtonState", "Failed to find print attachment button with tooltip: " & m_explorerAttachmentsToolTip)
        End If
        oButton = Nothing

    End Sub

#End Region

    ''' <summary>
    ''' Waits PauseForSeconds seconds in 200 ms steps and pumps messages between sleeps, so Outlook
    ''' keeps redrawing; 3 seconds gives 15 steps.
    ''' </summary>
    Private Sub Pause()
        Dim secondsToPause As Integer
        Dim MyCounter As Integer = 0

        'Add a pause after printing
        secondsToPause = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PauseForSeconds", "0"))
        System.Windows.Forms.Application.DoEvents()

        ' With the default of 0 the loop is skipped and only the single DoEvents above runs.
        MyCounter = secondsToPause * 5
        While MyCounter <> 0
            System.Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            MyCounter -= 1
        End While

    End Sub

    ''' <summary>
    ''' A missing PrintStyle value (the first one written here; YSStartup always writes TempPath) is
    ''' taken as the first run and triggers writing all defaults. If PrintStyle exists, nothing is
    ''' written, even when other values are missing. Hotkeys default to
    ''' off and buttons to on. Each keystroke value is stored beside its display text: F8 for email,
    ''' F9 for attachments, F7 for both, matching the defaults read elsewhere.
    ''' </summary>
    Private Sub EnsureSettings()
        ' "Not Found" is the sentinel default that tells a missing PrintStyle apart from a stored
        ' value.
        Dim printStyle As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "Not Found")
        If printStyle = "Not Found" Then
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "BuiltIn")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "ClipToAndCC", "0")
            Dim currentTempPath As String = YSUtil_GetTempFolderPath()
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "TempPath", currentTempPath)
            'Email
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailHotkey", "0")
            ' Hotkeys in this class are registered from the HotkeyKeystroke* settings, not from
            ' these Mods and Value entries; while those settings are absent, the F8, F9 and F7
            ' defaults of those reads apply.
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyEmailMods", "0")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyEmailValue", "119")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyEmailDisplay", "F8 key")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintEmailButton", "1")

            'Attachments
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsHotkey", "0")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyAttachmentsMods", "0")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyAttachmentsValue", "120")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyAttachmentsDisplay", "F9 key")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintAttachmentsButton", "1")

            'Both
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothHotkey", "0")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyBothMods", "0")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyBothValue", "118")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "HotKeyBothDisplay", "F7 key")
            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "EnablePrintBothButton", "1")
        End If

    End Sub

    ''' <summary>
    ''' Picks a singular caption from the open item's type name: a TaskItem gives "Print Task". An
    ''' unlisted type, or no current item, gives "Print Item".
    ''' </summary>
    Private Function GetButtonTitleByInspector(ByRef olInsp As Microsoft.Office.Interop.Outlook.Inspector) As String
        Dim btnTitle As String

        btnTitle = m_inspectorEmailToolTip
        If Not olInsp.CurrentItem Is Nothing Then
            If OutlookTypeName(olInsp.CurrentItem) = "MailItem" Then
                btnTitle = "Print Email"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "MeetingItem" Then
                btnTitle = "Print Meeting"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "PostItem" Then
                btnTitle = "Print Post"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "AppointmentItem" Then
                btnTitle = "Print Appointment"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "ContactItem" Then
                btnTitle = "Print Contact"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "DistListItem" Then
                btnTitle = "Print Distribution List"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "JournalItem" Then
                btnTitle = "Print Journal"
            ElseIf OutlookTypeName(olInsp.CurrentItem) = "TaskItem" Then
                btnTitle = "Print Task"
            Else
                btnTitle = "Print Item"
            End If
        End If

        GetButtonTitleByInspector = btnTitle

    End Function

    ''' <summary>
    ''' Picks a plural caption from the folder's default item type: a contacts folder gives "Print
    ''' Contacts". No folder or an unlisted type gives "Print Items".
    ''' </summary>
    Private Function GetButtonTitleByExplorer(ByRef olExplorer As Microsoft.Office.Interop.Outlook.Explorer) As String
        Dim btnTitle As String
        Dim fldr As Microsoft.Office.Interop.Outlook.MAPIFolder

        btnTitle = "Print Items"
        ' CurrentFolder is read twice: once for the Nothing test and once to keep the folder.
        If Not olExplorer.CurrentFolder Is Nothing Then
            fldr = olExplorer.CurrentFolder
            If fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olMailItem Then
                btnTitle = "Print Email"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olPostItem Then
                btnTitle = "Print Posts"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem Then
                btnTitle = "Print Appointments"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olContactItem Then
                btnTitle = "Print Contacts"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olDistributionListItem Then
                btnTitle = "Print Distribution Lists"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olJournalItem Then
                btnTitle = "Print Journals"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem Then
                btnTitle = "Print Tasks"
            ElseIf fldr.DefaultItemType = Microsoft.Office.Interop.Outlook.OlItemType.olNoteItem Then
                btnTitle = "Print Notes"
            Else
                btnTitle = "Print Items"
            End If
        End If

        GetButtonTitleByExplorer = btnTitle

    End Function

    ''' <summary>
    ''' Returns True when the lower-cased message class is one of the four listed classes.
    ''' Otherwise, for MailItem and PostItem, it reads the security flags property and returns True
    ''' only when bit value 2 is set. Bit value 1 is only logged as encrypted. For example, flags 3
    ''' give True and flags 1 give False. Any other item with an ordinary class gives False, and an
    ''' error shows a message and also returns False.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(ByVal olEmail As Object) As Boolean

        On Error GoTo L0

        Dim vReturn As Boolean
        Dim msgClass As String
        Dim logName As String
        Dim olPA As Microsoft.Office.Interop.Outlook.PropertyAccessor
        Dim securityFlags As Long

        ' Late-bound: an object without MessageClass raises an error and the result is False.
        msgClass = olEmail.MessageClass
        msgClass = msgClass.ToLower
        If msgClass = "ipm.note.smime.multipartsigned" Then
            vReturn = True
        ElseIf msgClass = "ipm.note.secure.sign" Then
            vReturn = True
        ElseIf msgClass = "ipm.note.secure" Then
            vReturn = True
        ElseIf msgClass = "ipm.note.smime" Then
            vReturn = True
        Else
            vReturn = False
        End If

        WriteToLog("SignedOrEncrypted", "MessageClass: " & msgClass & "; Signed: " & vReturn)
        'Now decide if the email was signed.
        If OutlookTypeName(olEmail) = "MailItem" Or OutlookTypeName(olEmail) = "PostItem" Then
            ' Outlook items fall back to the flag test only when the class test failed, so a
            ' listed class always returns True for them.
            If Not vReturn Then
                'This is an alternate way to access the message flags as the standard way of accessing the MessageFlags
                'property fails to return the correct value
                olPA = CType(olEmail.PropertyAccessor, Microsoft.Office.Interop.Outlook.PropertyAccessor)
                ' GetProperty raises an error when the property is absent; the handler then
                ' returns False, and the caller treats the item as unencrypted.
                securityFlags = CLng(olPA.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6E010003"))
                logName = "IsItSigned"

                WriteToLog(logName, "Original flag value is: " & securityFlags)

                If (securityFlags And 1) <> 0 Then
                    WriteToLog(logName, "Encrypted: True")
                End If
                ' And with 2 tests a single bit: values 2 and 3 count as signed, while 0 and 1 do
                ' not.
                If (securityFlags And 2) <> 0 Then
                    WriteToLog(logName, "Signed: True")
                    vReturn = True
                Else
                    WriteToLog(logName, "Signed: False")
                    vReturn = False
                End If
            End If
        ElseIf OutlookTypeName(olEmail).StartsWith("RDO") Then
            ' For RDO objects the flag test runs even when the class already matched, so its
            ' result replaces the class-based answer.
            securityFlags = olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
            logName = "IsItSignedRDO"
            WriteToLog(logName, "Original flag value is: " & securityFlags)

            If (securityFlags And 1) <> 0 Then
                WriteToLog(logName, "Encrypted: True")
            End If
            If (securityFlags And 2) <> 0 Then
                WriteToLog(logName, "Signed: True")
                vReturn = True
            Else
                WriteToLog(logName, "Signed: False")
                vReturn = False
            End If
        End If

        ' Both branches leave the class result in place for any other type name.
        IsItSignedOrEncrypted = vReturn

        Exit Function

L0:
        WriteToLog("IsItSignedOrEncrypted", "Error occurred.  Reason: " & Err.Description)
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.IsItSignedOrEncrypted")

    End Function

    ''' <summary>
    ''' Needs m_engine; after YSShutdown sets it to Nothing, any call here raises a null reference.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        m_engine.WriteToLog(Me, functionName, msg)
    End Sub

    ''' <summary>
    ''' Returns the owner's name when the item lives in a delegate Exchange mailbox, otherwise the
    ''' current user's name. The current user's name is assigned to the function result first, so if
    ''' a later step fails the handler still returns that name.
    ''' </summary>
    Private Function FetchMailboxOwnerName(ByVal myRDOMail As Redemption.RDOMail) As String

        On Error GoTo L0
        Dim lineNumber As Integer = 4
        Dim mailboxOwnerName As String
        Dim theStore As Redemption.RDOStore
        Dim exchStore As Redemption.RDOExchangeMailboxStore
        Dim rdoAddressEntry As Redemption.RDOAddressEntry

        ' If reading CurrentUser itself fails, the result stays Nothing.
        rdoAddressEntry = m_rdoSession.CurrentUser
        FetchMailboxOwnerName = rdoAddressEntry.Name
        rdoAddressEntry = Nothing

        'The person who is reading this should always be placed in the "from" field
        'in a RDO object.  When acessing a delegate mailbox, using the
        'myRDOMail.SenderName causes the name of the mailbox owner to be returned instead
        'of the name of the current user.  That is incorrect

        lineNumber = 6
        theStore = myRDOMail.Store
        ' Opening another user's delegated mailbox yields that mailbox's owner, not the signed-in
        ' user.
        If theStore.StoreKind = Redemption.TxStoreKind.skDelegateExchangeMailbox Then
            lineNumber = 8
            exchStore = CType(theStore, Redemption.RDOExchangeMailboxStore)
            rdoAddressEntry = exchStore.Owner
            mailboxOwnerName = rdoAddressEntry.Name
            rdoAddressEntry = Nothing
            exchStore = Nothing
        Else
            lineNumber = 10
            rdoAddressEntry = m_rdoSession.CurrentUser
            mailboxOwnerName = rdoAddressEntry.Name
            rdoAddressEntry = Nothing
        End If

        theStore = Nothing
        myRDOMail = Nothing

        Return (mailboxOwnerName)

L0: WriteToLog("FetchMailboxOwnerName", "Error occurred at line " & lineNumber & ".  Reason: " & Err.Description)
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.FetchMailboxOwnerName")
    End Function

    ''' <summary>
    ''' Runs on the thread started by YSStartup. It reads the user's Word options once and copies
    ''' five of them into the shared PrintOnDemandModule.m_WordSetting. An exception is shown in a
    ''' message box from this background thread, and the shared values stay as they were.
    ''' </summary>
    Private Sub DoWordStartUp()
        'Cache the Word Automation settings so we don't have to worry about user changes!!
        Dim myWordSetting As New WordSettting

        Try
            myWordSetting.GetUserWordSettings()

            ' Only these five options are copied; any other field of myWordSetting.WordOptions
            ' stays out of the shared copy.
            PrintOnDemandModule.m_WordSetting.wordAppAutomationSecurity = myWordSetting.WordOptions.wordAppAutomationSecurity
            PrintOnDemandModule.m_WordSetting.wordAppDisplayAlerts = myWordSetting.WordOptions.wordAppDisplayAlerts
            PrintOnDemandModule.m_WordSetting.wordAppOptionsCheckSpellingAsYouType = myWordSetting.WordOptions.wordAppOptionsCheckSpellingAsYouType
            PrintOnDemandModule.m_WordSetting.wordAppOptionsCheckGrammarAsYouType = myWordSetting.WordOptions.wordAppOptionsCheckGrammarAsYouType
            PrintOnDemandModule.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling = myWordSetting.WordOptions.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.DoPDFWork_1")
        End Try
    End Sub

    ''' <summary>
    ''' Parameter block for ShellExecuteEx; cbSize must hold the structure's size before the call,
    ''' and fMask selects which optional fields the call reads.
    ''' </summary>
    Private Structure SHELLEXECUTEINFO
        Dim cbSize As Integer
        Dim fMask As Integer
        Dim hWnd As Integer
        Dim lpVerb As String
        Dim lpFile As String
        Dim lpParameters As String
        Dim lpDirectory As String
        Dim nShow As Integer
        Dim hInstApp As Integer

        ' Optional fields
        Dim lpIDList As Integer
        Dim lpClass As String
        Dim hkeyClass As Integer
        Dim dwHotKey As Integer
        Dim hIcon As Integer
        Dim hProcess As Integer
    End Structure

    ''' <summary>
    ''' Returns milliseconds since system start as a 32-bit value.
    ''' </summary>
    Private Declare Function GetTickCount Lib "kernel32" () As Integer
    Private Declare Function ShellExecuteEx Lib "shell32.dll" (ByRef sei As SHELLEXECUTEINFO) As Integer
    ''' <summary>
    ''' Aliased to the ANSI entry point, and a Declare without a charset modifier marshals its
    ''' strings as ANSI to match.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

#Region " Public Methods "

    ''' <summary>
    ''' Wraps one item in a CPrintItem job and runs it. The job carries the session, engine, Outlook
    ''' app, item, language strings and options, with the attachment filter set to "*.*". PrintItem
    ''' runs on a new thread through DoWork while this call waits, and the job's success flag is
    ''' returned. A Nothing item returns False without creating a job. The item passed in is
    ''' released before returning, so callers must not use it afterwards. An error shows a message
    ''' and returns False.
    ''' </summary>
    Public Function Print(ByVal myRDOMail As Redemption.RDOMail, ByVal WhatToPrintEmailWanted As Boolean, _
                          ByVal WhatToPrintAttachmentsWanted As Boolean) As Boolean

        Dim currentOptions As PrintOnDemandShared.CPrintItem.Options
        Dim myThread As System.Threading.Thread
        Dim myProcessPrint As PrintOnDemandShared.CPrintItem
        Dim success As Boolean

        On Error GoTo L0

        ' The Nothing check protects the cases where decryption or lookup produced no object.
        If Not myRDOMail Is Nothing Then

            currentOptions.WhatToPrintEmailWanted = WhatToPrintEmailWanted
            currentOptions.WhatToPrintAttachmentsFilter = "*.*"
            currentOptions.WhatToPrintAttachmentsWanted = WhatToPrintAttachmentsWanted

            'The options are setup, get the queue entry item
            myProcessPrint = New PrintOnDemandShared.CPrintItem()

            myProcessPrint.ProcessInfo.RdoSession = m_rdoSession
            myProcessPrint.ProcessInfo.Engine = m_engine
            myProcessPrint.ProcessInfo.olApp = m_engine.olApp
            myProcessPrint.ProcessInfo.RDOMail = myRDOMail
            myProcessPrint.ProcessInfo.LangStrings = m_langStrings
            myProcessPrint.ProcessInfo.TheOptions = currentOptions
            myProcessPrint.ProcessInfo.PrintFileName = ""

            ' DoWork receives the job as Object because a parameterized thread start passes a
            ' single Object argument.
            myThread = New System.Threading.Thread(AddressOf DoWork)
            myThread.Start(myProcessPrint)

            ' Blocks the caller until this call's own worker has finished. It pumps messages every
            ' 100 ms so Outlook stays responsive. DoEvents also lets other button, menu or hotkey
            ' handlers run during this wait; such a call to Print runs its own job and worker.
            While myThread.IsAlive
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End While

            ' Read only after the worker has finished. Dispose follows, so nothing on
            ' myProcessPrint is used after this block.
            success = myProcessPrint.ProcessInfo.success
            If success Then
                WriteToLog("YSSendMessage", "Successfully printed email with subject '" & myRDOMail.Subject & "'")
            Else
                WriteToLog("YSSendMessage", "Error printed email with subject '" & myRDOMail.Subject & "'")
            End If

            ' Releases the caller's RDO item before returning; the Subject reads above must come
            ' before this line.
            YSUtil_DestroyComObject(myRDOMail)
            myRDOMail = Nothing
            ' Dispose comes last, after success has been read.
            myProcessPrint.Dispose()



            Return (success)

        End If

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.Print")

    End Function

    ''' <summary>
    ''' Converts an Outlook item to an RDO mail ready for printing. Items whose class is listed in
    ''' FormsList return Nothing without conversion. Otherwise the item is saved first if it has
    ''' pending changes (except meeting items on Outlook 15), converted with decryption when needed,
    ''' and its attachment count is checked against the Outlook item. On a mismatch it is reopened
    ''' by EntryID, then searched in Drafts by subject. If every attempt fails the user is told and
    ''' Nothing is returned.
    ''' </summary>
    Private Function FetchRDOMail(ByVal olItem As Object) As Redemption.RDOMail

        On Error GoTo L0

        Dim lineNumber As Integer = 2
        Dim isOutlook As Boolean
        Dim olApp As Microsoft.Office.Interop.Outlook.Application
        Dim myRDOMail As Redemption.RDOMail
        Dim encryptedRDOItem As Redemption.RDOEncryptedMessage
        Dim Encrypted As Boolean
        Dim outlookVersion As String


        FetchRDOMail = Nothing
        myRDOMail = Nothing
        lineNumber = 4
        WriteToLog("ProcessItem", "Entering with subject '" & olItem.Subject & "' and type '" & OutlookTypeName(olItem) & "'")

        lineNumber = 6
        ' MessageClass is read late-bound; the allowed-class test decides whether any conversion
        ' happens at all.
        If MyAllowedMessageClass(olItem.MessageClass) Then
            lineNumber = 8
            isOutlook = True
            olApp = m_engine.olApp
            outlookVersion = olApp.Version
            ' Version text such as "15.0.x" matches; every other version saves meeting items
            ' normally.
            If outlookVersion.StartsWith("15") Then
                If OutlookTypeName(olItem) = "MeetingItem" Then
                    'This test prevents Outlook 2013 from issuing a Save Changes prompt if a meeting has been declined.
                    isOutlook = False
                    WriteToLog("ProcessItem", "Save declined for " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
                End If
            End If

            ' Saved is True when nothing is pending, so no Save call is needed.
            If olItem.Saved Then
                isOutlook = False
            End If
            lineNumber = 10

            'NOTE:  The following line of code can trigger
            '   -	A UI prompt (if Outlook is prompting here)
            '   -	An Error (if Outlook is stopping here)
            '   -	Not even show (if we exited Outlook without Saving the email but it was losing a prompt)
            On Error Resume Next
            If isOutlook Then
                olItem.Save()
                WriteToLog("ProcessItem", "Calling Save on " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
            End If

            lineNumber = 500
            ' Runs under Resume Next, so a failed test leaves Encrypted False and conversion
            ' continues as an ordinary message.
            Encrypted = IsItSignedOrEncrypted(olItem)
            myRDOMail = CType(m_rdoSession.GetRDOObjectFromOutlookObject(olItem, Encrypted), Redemption.RDOMail)

            If Encrypted Then
                lineNumber = 502
                encryptedRDOItem = CType(myRDOMail, Redemption.RDOEncryptedMessage)

                lineNumber = 504
                myRDOMail = Nothing
                myRDOMail = encryptedRDOItem.GetDecryptedMessage()
            End If

            lineNumber = 20
            WriteToLog("FetchRDOMail", "Number of RDO attachments: " & myRDOMail.Attachments.Count)
            WriteToLog("FetchRDOMail", "Number of Outlook attachments: " & olItem.Attachments.Count)
            ' When Outlook reports 2 attachments but the RDO copy reports 0, the RDO object is
            ' dropped and the item is reopened from the store below.
            If olItem.Attachments.Count <> myRDOMail.Attachments.Count Then
                myRDOMail = Nothing
            End If

            lineNumber = 22

            ' Also reached when conversion itself produced Nothing.
            If myRDOMail Is Nothing Then
                Dim iid As String
                iid = CStr(olItem.EntryID)
                myRDOMail = m_rdoSession.GetMessageFromID(iid)
                If myRDOMail Is Nothing Then
                    lineNumber = 24
                    myRDOMail = FindInDrafts(m_rdoSession, olItem.Subject)
                End If
                ' Errors from GetMessageFromID or FindInDrafts are skipped under Resume Next and
                ' cleared here; only a Nothing result decides failure.
                Err.Clear()
                If myRDOMail Is Nothing Then
                    YSUtil_MsgBox("Error occurred: Failed to obtain item.", MsgBoxStyle.OkOnly, "")
                    FetchRDOMail = Nothing
                    Exit Function
                Else
                    WriteToLog("FetchRDOMail", "Redo Number of RDO attachments: " & myRDOMail.Attachments.Count)
                End If
            End If
            ' Restores the L0 handler for the rest of the function.
            On Error GoTo L0
        End If

        FetchRDOMail = myRDOMail

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & " Reason: " & Err.Description, MsgBoxStyle.OkOnly, "PrintOnDemand.FetchRDOMail")


    End Function

    ''' <summary>
    ''' Returns False when the message class matches an entry of the FormsList setting, ignoring
    ''' case. A class starting with "IPM.Note." also matches an entry equal to its suffix, so
    ''' "IPM.Note.Custom" is blocked by the entry "Custom". An empty or missing setting allows every
    ''' class. An error shows a message and returns the value set so far.
    ''' </summary>
    Private Function MyAllowedMessageClass(ByVal messageClassName As String) As Boolean
        On Error GoTo L0

        Dim PhraseIndex As Integer
        Dim badMessageClass As String
        Dim blockedMessageClass As String
        Dim myKeyword As ElnetoShared.CKeywords
        Dim shortMessageClassName As String

        MyAllowedMessageClass = True
        ' FormsList holds the blocked classes; the default of "" means nothing is blocked.
        blockedMessageClass = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "FormsList", "")
        If blockedMessageClass <> "" Then
            myKeyword = New ElnetoShared.CKeywords
            ' Entries are split on a semicolon followed by a space.
            myKeyword.KeywordListDelimiter = "; "
            myKeyword.KeywordList = blockedMessageClass
            For PhraseIndex = 0 To myKeyword.PhraseCount() - 1
                'get the user-selected phrase
                badMessageClass = myKeyword.PhraseItem(PhraseIndex)

                WriteToLog("AllowedMessageClass", "Checking " & messageClassName & " vs " & badMessageClass)

                ' Full-name match, case-insensitive under the current culture.
                If messageClassName.Equals(badMessageClass, System.StringComparison.CurrentCultureIgnoreCase) Then
                    MyAllowedMessageClass = False
                    Exit For
                Else
                    ' This prefix test is case-sensitive, and Replace removes every occurrence of
                    ' the prefix text, not only the leading one.
                    If messageClassName.StartsWith("IPM.Note.") Then
                        shortMessageClassName = messageClassName.Replace("IPM.Note.", "")
                        WriteToLog("AllowedMessageClass", "Checking " & shortMessageClassName & " vs " & badMessageClass)
                        If shortMessageClassName.Equals(badMessageClass, System.StringComparison.CurrentCultureIgnoreCase) Then
                            MyAllowedMessageClass = False
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.AllowedMessageClass")
    End Function

    ''' <summary>
    ''' Scans the default Drafts folder from the last item down and returns the first item whose
    ''' subject equals subjectToLookFor, or Nothing. With two drafts of the same subject, the one at
    ''' the higher index is returned. An error shows a message and returns Nothing.
    ''' </summary>
    Private Function FindInDrafts(ByRef myRDOSession As Redemption.RDOSession, ByRef subjectToLookFor As String) As Redemption.RDOMail

        On Error GoTo L0

        Dim oDraftFolder As Redemption.RDOFolder
        Dim oDraftItems As Redemption.RDOItems
        Dim myrdomail As Redemption.RDOMail = Nothing
        Dim msgIndex As Integer

        Dim foundIt As Boolean

        FindInDrafts = Nothing

        ' Always the session's default Drafts folder, whatever store the original item came from.
        oDraftFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
        oDraftItems = oDraftFolder.Items

        ' Counts down from the last index; a Drafts folder with no items skips the loop and
        ' returns Nothing.
        For msgIndex = oDraftItems.Count To 1 Step -1
            myrdomail = oDraftFolder.Items.Item(msgIndex)
            If myrdomail.Subject = subjectToLookFor Then
                foundIt = True
                Exit For
            End If
            myrdomail = Nothing
        Next

        ' The match is returned before myrdomail is cleared on the next line.
        If foundIt Then
            FindInDrafts = myrdomail
        End If
        myrdomail = Nothing
        oDraftItems = Nothing
        oDraftFolder = Nothing


        Exit Function
L0:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.FindInDrafts")
        myrdomail = Nothing
        oDraftItems = Nothing
        oDraftFolder = Nothing
    End Function
#End Region
#Region "OnePrintQueueProcesingWorker"

    ''' <summary>
    ''' Worker body for Print; it runs the job that Print handed to its thread.
    ''' </summary>
    Private Sub DoWork(ByVal processPrint As Object)

        Try

            ' A job object that is not a CPrintItem makes the cast throw, and the Catch below
            ' shows the message.
            With CType(processPrint, PrintOnDemandShared.CPrintItem)

                ' Runs the whole print job on this worker thread; Print reads ProcessInfo.success
                ' only after this thread has ended. Catching here keeps an exception from ending
                ' the process through an unhandled worker-thread exception.
                .PrintItem()

            End With
        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.DoPDFWork_1")
        End Try
    End Sub

#End Region
#End Region
End Class
