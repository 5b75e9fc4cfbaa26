Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace Global.ElnetoShared
    ''' <summary>
    ''' Helpers the engine's modules share: the application title the settings are kept under, message
    ''' boxes, language strings, folders, hotkeys and wildcard compares.
    ''' </summary>
    Public Class CYSUtil

        ''' <summary>
        ''' The engine's application title. GetSetting/SaveSetting keep every module's settings under it.
        ''' </summary>
        Public Shared Function YSUtil_GetAppTitle() As String
            Return "RalvoNix"
        End Function

        ''' <summary>
        ''' Shows the message with MsgBox and writes it to the log too, under the title as section.
        ''' </summary>
        Public Shared Function YSUtil_MsgBox(ByVal msg As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "") As MsgBoxResult
            Dim myLog As New CLog
            myLog.SaveMessage(title, "MsgBox", msg, True)
            myLog = Nothing
            Return MsgBox(msg, buttons, title)
        End Function

        ''' <summary>
        ''' Fills dict from Languages\[moduleName].txt beside the DLL. Each line is id=text; lines
        ''' without "=" are skipped.
        ''' </summary>
        Public Shared Sub YSUtil_LoadLanguageStrings(ByRef dict As Dictionary(Of String, String), ByVal moduleName As String)
            Dim langPath As String = Path.Combine(Path.GetDirectoryName(GetType(CYSUtil).Assembly.Location), "Languages", moduleName & ".txt")
            Dim sLine As String
            Dim iPos As Integer

            dict = New Dictionary(Of String, String)
            For Each sLine In File.ReadAllLines(langPath, System.Text.Encoding.UTF8)
                iPos = InStr(sLine, "=")
                If iPos > 0 Then
                    dict(Trim(Left(sLine, iPos - 1))) = Mid(sLine, iPos + 1)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the language string with the given id, or an empty string when there is none.
        ''' </summary>
        Public Shared Function YSUtil_GetHelpForControl(ByVal dict As Dictionary(Of String, String), ByVal id As String) As String
            Dim sText As String = String.Empty
            dict.TryGetValue(id, sText)
            Return sText
        End Function

        ''' <summary>
        ''' The user name of the installed volume licence, which the engine's licence installer keeps
        ''' in the settings (section VolumeLicense, value UserName). Empty when no licence is installed.
        ''' </summary>
        Public Shared Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return GetSetting(YSUtil_GetAppTitle(), "VolumeLicense", "UserName", "")
        End Function

        ''' <summary>
        ''' The engine's temp folder, the same one YSUtil_GetUserTempFolder(False) returns.
        ''' </summary>
        Public Shared Function YSUtil_GetTempFolderPath() As String
            Return YSUtil_GetUserTempFolder(False)
        End Function

        ''' <summary>
        ''' The engine's folder under the user's temp folder, with a trailing separator; it is created
        ''' when missing. With bClear True its contents are deleted first.
        ''' </summary>
        Public Shared Function YSUtil_GetUserTempFolder(ByVal bClear As Boolean) As String
            Dim sFolder As String = Path.Combine(Path.GetTempPath(), YSUtil_GetAppTitle()) & Path.DirectorySeparatorChar
            If bClear Then
                YSUtil_RecursiveDeleteFolder(sFolder, True)
            End If
            Directory.CreateDirectory(sFolder)
            Return sFolder
        End Function

        ''' <summary>
        ''' Creates an empty file with a unique name ending in .tmp in the temp folder and returns its
        ''' path.
        ''' </summary>
        Public Shared Function YSUtil_GetTempFileName(ByVal prefix As String) As String
            Dim sFile As String = YSUtil_GetUserTempFolder(False) & prefix & Guid.NewGuid().ToString("N") & ".tmp"
            File.Create(sFile).Close()
            Return sFile
        End Function

        ''' <summary>
        ''' The engine's application data folder, with a trailing separator; it is created when
        ''' missing. bCommon True gives the one shared by all users, False the current user's.
        ''' </summary>
        Public Shared Function YSUtil_GetAppDataFolder(ByVal bCommon As Boolean) As String
            Dim myFolder As Environment.SpecialFolder = Environment.SpecialFolder.ApplicationData
            If bCommon Then
                myFolder = Environment.SpecialFolder.CommonApplicationData
            End If
            Dim sFolder As String = Path.Combine(Environment.GetFolderPath(myFolder), YSUtil_GetAppTitle()) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(sFolder)
            Return sFolder
        End Function

        ''' <summary>
        ''' Deletes the folder's files and subfolders; with bContentsOnly False the folder itself goes
        ''' too. Files that cannot be deleted (still in use) are left where they are.
        ''' </summary>
        Public Shared Sub YSUtil_RecursiveDeleteFolder(ByVal folderPath As String, ByVal bContentsOnly As Boolean)
            On Error Resume Next
            Dim sEntry As String

            If Not Directory.Exists(folderPath) Then Exit Sub
            For Each sEntry In Directory.GetFiles(folderPath)
                File.Delete(sEntry)
            Next
            For Each sEntry In Directory.GetDirectories(folderPath)
                YSUtil_RecursiveDeleteFolder(sEntry, False)
            Next
            If Not bContentsOnly Then
                Directory.Delete(folderPath, False)
            End If
        End Sub

        ''' <summary>
        ''' Turns a keystroke text such as "F8", "Ctrl+Shift+P" or "Alt+F9" into a KeyStroke.
        ''' </summary>
        Public Shared Function YSUtil_ConvertToHotkey(ByVal hotkeyText As String) As HookLibrary.KeyStroke
            Dim myHotkey As New HookLibrary.KeyStroke
            Dim sPart As String

            For Each sPart In Split(hotkeyText, "+")
                Select Case UCase(Trim(sPart))
                    Case "CTRL", "CONTROL"
                        myHotkey.Modifiers = myHotkey.Modifiers Or Keys.Control
                    Case "SHIFT"
                        myHotkey.Modifiers = myHotkey.Modifiers Or Keys.Shift
                    Case "ALT"
                        myHotkey.Modifiers = myHotkey.Modifiers Or Keys.Alt
                    Case Else
                        myHotkey.Key = CType([Enum].Parse(GetType(Keys), Trim(sPart), True), Keys)
                End Select
            Next
            Return myHotkey
        End Function

        ''' <summary>
        ''' Releases a COM object; anything else is left to the garbage collector.
        ''' </summary>
        Public Shared Sub YSUtil_DestroyComObject(ByVal obj As Object)
            If obj IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(obj) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            End If
        End Sub

        ''' <summary>
        ''' Compares text with a pattern in which * stands for any run of characters and ? for one
        ''' character, ignoring case. Returns True (-1) on a match and 0 otherwise.
        ''' </summary>
        Public Shared Function YSUtil_Compare(ByVal text As String, ByVal pattern As String) As Integer
            Dim sRegex As String = "^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$"
            Return CInt(Regex.IsMatch(text, sRegex, RegexOptions.IgnoreCase Or RegexOptions.Singleline))
        End Function

        ''' <summary>
        ''' The type name of an Outlook or RDO item, e.g. "MailItem", "NoteItem" or "RDOMail".
        ''' </summary>
        Public Shared Function OutlookTypeName(ByVal obj As Object) As String
            Return TypeName(obj)
        End Function
    End Class
End Namespace
