' Host example: the stand-in for the Outlook add-in engine (RalvoNix). It implements the engine's
' side of the contract, IEngineAPI: it keeps the module's buttons, menu entries, hotkeys and
' subscriptions in lists (the host prints their changes) and writes the module's log lines to a log file.
Imports ElnetoInterfaceEngine
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook

Public Class MenuEntry
    Public Id As Integer
    Public Menu As String
    Public Caption As String
    Public Hotkey As String
End Class

Public Class Engine
    Implements IEngineAPI

    Private ReadOnly m_app As Application
    Public ReadOnly ExplorerButtons As New List(Of CommandBarButton)
    Public ReadOnly InspectorButtons As New List(Of CommandBarButton)
    Public ReadOnly Menus As New List(Of MenuEntry)
    Public ReadOnly Hotkeys As New List(Of HookLibrary.KeyStroke)
    Public ReadOnly Subscriptions As New List(Of EventSelectors.EventSelectorType)
    Public ReadOnly LogPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "PrintOnDemandHost.log")

    Public Sub New(ByVal app As Application)
        m_app = app
    End Sub

    Public ReadOnly Property olApp As Application Implements IEngineAPI.olApp
        Get
            Return m_app
        End Get
    End Property

    Public Sub WriteToLog(ByVal [module] As Object, ByVal functionName As String, ByVal msg As String) Implements IEngineAPI.WriteToLog
        SyncLock LogPath
            IO.File.AppendAllText(LogPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}{3}", DateTime.Now, functionName, msg, Environment.NewLine))
        End SyncLock
    End Sub

    ''' <summary>Buttons are keyed by tooltip, as the module finds and removes them by it.</summary>
    Private Sub AddButton(ByVal list As List(Of CommandBarButton), ByVal buttonId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal beginGroup As Boolean, ByVal caption As String)
        list.RemoveAll(Function(b) b.TooltipText = toolTip)
        list.Add(New CommandBarButton With {.Id = buttonId, .FaceId = faceId, .TooltipText = toolTip, .BeginGroup = beginGroup, .Caption = caption})
    End Sub

    Public Sub YSAddButtonExplorer(ByVal [module] As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal beginGroup As Boolean, ByVal explorer As Explorer, ByVal imageName As String, ByVal caption As String) Implements IEngineAPI.YSAddButtonExplorer
        AddButton(ExplorerButtons, buttonId, faceId, toolTip, beginGroup, caption)
    End Sub

    Public Sub YSAddButtonInspector(ByVal [module] As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal beginGroup As Boolean, ByVal inspector As Inspector, ByVal imageName As String, ByVal caption As String) Implements IEngineAPI.YSAddButtonInspector
        AddButton(InspectorButtons, buttonId, faceId, toolTip, beginGroup, caption)
    End Sub

    Public Sub YSRemoveButtonExplorer(ByVal [module] As Object, ByVal toolTip As String) Implements IEngineAPI.YSRemoveButtonExplorer
        ExplorerButtons.RemoveAll(Function(b) b.TooltipText = toolTip)
    End Sub

    Public Sub YSRemoveButtonInspector(ByVal [module] As Object, ByVal toolTip As String) Implements IEngineAPI.YSRemoveButtonInspector
        InspectorButtons.RemoveAll(Function(b) b.TooltipText = toolTip)
    End Sub

    Public Function YSFindButtonExplorer(ByVal toolTip As String) As CommandBarButton Implements IEngineAPI.YSFindButtonExplorer
        Return ExplorerButtons.Find(Function(b) b.TooltipText = toolTip)
    End Function

    Public Sub YSAddMenuInspector(ByVal [module] As Object, ByVal menuId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal menuName As String, ByVal inspector As Inspector, ByVal hotkeyText As String, ByVal imageName As String, ByVal caption As String) Implements IEngineAPI.YSAddMenuInspector
        Menus.Add(New MenuEntry With {.Id = menuId, .Menu = menuName.Replace("&", ""), .Caption = caption, .Hotkey = hotkeyText})
    End Sub

    Public Sub YSAddHotkey(ByVal [module] As Object, ByVal hotkey As HookLibrary.KeyStroke) Implements IEngineAPI.YSAddHotkey
        If Not Hotkeys.Exists(Function(k) k.IsMatch(hotkey)) Then Hotkeys.Add(hotkey)
    End Sub

    Public Sub YSRemoveHotkey(ByVal [module] As Object, ByVal hotkey As HookLibrary.KeyStroke) Implements IEngineAPI.YSRemoveHotkey
        Hotkeys.RemoveAll(Function(k) k.IsMatch(hotkey))
    End Sub

    Public Sub YSSubscribeToItemEvent(ByVal [module] As Object, ByVal selector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) Implements IEngineAPI.YSSubscribeToItemEvent
        If Not Subscriptions.Contains(selector) Then Subscriptions.Add(selector)
    End Sub

    ''' <summary>One line for each button, menu entry, hotkey and subscription, to show what a step changed.</summary>
    Public Function State() As List(Of String)
        Dim lines As New List(Of String)
        For Each b In ExplorerButtons
            lines.Add(String.Format("explorer button {0} '{1}' (tooltip '{2}'{3})", b.Id, b.Caption, b.TooltipText, If(b.Enabled, "", ", disabled")))
        Next
        For Each b In InspectorButtons
            lines.Add(String.Format("inspector button {0} '{1}' (tooltip '{2}')", b.Id, b.Caption, b.TooltipText))
        Next
        For Each m In Menus
            lines.Add(String.Format("menu {0} > {1} '{2}'{3}", m.Id, m.Menu, m.Caption, If(String.IsNullOrEmpty(m.Hotkey), "", " [" & m.Hotkey & "]")))
        Next
        For Each k In Hotkeys
            lines.Add("hotkey " & k.ToString())
        Next
        For Each s In Subscriptions
            lines.Add("subscribed to " & s.ToString())
        Next
        Return lines
    End Function
End Class
