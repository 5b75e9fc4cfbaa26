' Stand-in for Microsoft Word's object model (Microsoft.Office.Interop.Word): the application, its
' documents and options, and the enums, as far as the module calls them. The user's options
' (spelling and grammar checks) live in the current user's registry, as Word keeps them, so what
' one Word sets the next one reads; AutomationSecurity and DisplayAlerts belong to one Word only.
Imports Microsoft.Win32

Namespace Microsoft.Office.Interop.Word
    ''' <summary>
    ''' Imitates Word's application object: opened documents stay listed until closed, and spelling
    ''' and grammar options persist in the current user's registry.
    ''' </summary>
    Public Class Application
        Public Property AutomationSecurity As Microsoft.Office.Core.MsoAutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityLow
        Public Property DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll
        Public ReadOnly Property Options As New Options
        Public ReadOnly Property Documents As New Documents

        Public ReadOnly Property Version As String
            Get
                ' Fixed at 16.0 here, while Word reports the version actually installed.
                Return "16.0"
            End Get
        End Property

        Public Function InchesToPoints(ByVal Inches As Single) As Single
            Return Inches * 72
        End Function

        ''' <summary>
        ''' Here Quit only closes each open document, ending no process and ignoring OriginalFormat
        ''' and RouteDocument, whereas Word's Quit exits the application.
        ''' </summary>
        Public Function Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing,
                             Optional ByVal RouteDocument As Object = Nothing) As Object
            For Each doc As Document In Documents.OpenDocuments.ToArray()
                doc.Close(SaveChanges)
            Next
            Return Nothing
        End Function
    End Class

    Public Class Documents
        Friend ReadOnly OpenDocuments As New List(Of Document)

        Public ReadOnly Property Count As Integer
            Get
                Return OpenDocuments.Count
            End Get
        End Property

        ' The arguments in Word's order, as far as the module passes them.
        Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing,
                             Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing,
                             Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing,
                             Optional ByVal Visible As Object = Nothing) As Document
            ' Every argument but FileName is ignored here, so ReadOnly and the passwords have no
            ' effect as they would in Word.
            Dim doc As New Document(Me, CStr(FileName))
            OpenDocuments.Add(doc)
            Return doc
        End Function
    End Class

    ''' <summary>The user's Word options, kept in HKCU\Software\Microsoft\Office\16.0\Word\Options.</summary>
    Public Class Options
        Private Const m_keyPath As String = "Software\Microsoft\Office\16.0\Word\Options"

        Public Property CheckSpellingAsYouType As Boolean
            Get
                Return ReadOption("CheckSpellingAsYouType")
            End Get
            Set(ByVal value As Boolean)
                WriteOption("CheckSpellingAsYouType", value)
            End Set
        End Property

        Public Property CheckGrammarAsYouType As Boolean
            Get
                Return ReadOption("CheckGrammarAsYouType")
            End Get
            Set(ByVal value As Boolean)
                WriteOption("CheckGrammarAsYouType", value)
            End Set
        End Property

        Public Property CheckGrammarWithSpelling As Boolean
            Get
                Return ReadOption("CheckGrammarWithSpelling")
            End Get
            Set(ByVal value As Boolean)
                WriteOption("CheckGrammarWithSpelling", value)
            End Set
        End Property

        ' Word's own default for each of these options is on.
        Private Function ReadOption(ByVal name As String) As Boolean
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(m_keyPath)
                Return CInt(key.GetValue(name, 1)) <> 0
            End Using
        End Function

        Private Sub WriteOption(ByVal name As String, ByVal value As Boolean)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(m_keyPath)
                key.SetValue(name, If(value, 1, 0), RegistryValueKind.DWord)
            End Using
        End Sub
    End Class

    Public Enum WdAlertLevel
        wdAlertsNone = 0
        wdAlertsAll = -1
    End Enum

    Public Enum WdSaveFormat
        wdFormatPDF = 17
    End Enum

    Public Enum WdPrintOutRange
        wdPrintAllDocument = 0
        wdPrintFromTo = 3
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
    End Enum

    Public Enum WdPageNumberAlignment
        wdAlignPageNumberLeft = 0
        wdAlignPageNumberCenter = 1
        wdAlignPageNumberRight = 2
    End Enum

    Public Enum WdRelativeVerticalPosition
        wdRelativeVerticalPositionParagraph = 2
    End Enum

    Public Enum WdRelativeHorizontalPosition
        wdRelativeHorizontalPositionCharacter = 3
    End Enum

    Public Enum WdRelativeHorizontalSize
        wdRelativeHorizontalSizeMargin = 0
    End Enum

    Public Enum WdPreferredWidthType
        wdPreferredWidthPercent = 2
    End Enum
End Namespace
