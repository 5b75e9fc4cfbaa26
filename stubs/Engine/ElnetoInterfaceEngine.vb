' Stand-in for ElnetoInterfaceEngine, the contract between the Outlook add-in engine and its
' modules, as this module uses it. The engine (the host program) implements IEngineAPI; a module
' implements IModuleAPI.
Imports Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine
    Public Class EventSelectors
        Public Enum EventSelectorType
            OutlookExplorerCurrentFolderChange = 1
        End Enum
    End Class

    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    Public Interface IEngineAPI
        ReadOnly Property olApp As Application
        Sub WriteToLog(ByVal [module] As Object, ByVal functionName As String, ByVal msg As String)
        Sub YSAddButtonExplorer(ByVal [module] As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal beginGroup As Boolean, ByVal explorer As Explorer, ByVal imageName As String, ByVal caption As String)
        Sub YSAddButtonInspector(ByVal [module] As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal beginGroup As Boolean, ByVal inspector As Inspector, ByVal imageName As String, ByVal caption As String)
        Sub YSRemoveButtonExplorer(ByVal [module] As Object, ByVal toolTip As String)
        Sub YSRemoveButtonInspector(ByVal [module] As Object, ByVal toolTip As String)
        Function YSFindButtonExplorer(ByVal toolTip As String) As Microsoft.Office.Core.CommandBarButton
        Sub YSAddMenuInspector(ByVal [module] As Object, ByVal menuId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal menuName As String, ByVal inspector As Inspector, ByVal hotkeyText As String, ByVal imageName As String, ByVal caption As String)
        Sub YSAddHotkey(ByVal [module] As Object, ByVal hotkey As HookLibrary.KeyStroke)
        Sub YSRemoveHotkey(ByVal [module] As Object, ByVal hotkey As HookLibrary.KeyStroke)
        Sub YSSubscribeToItemEvent(ByVal [module] As Object, ByVal selector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String)
    End Interface
End Namespace
