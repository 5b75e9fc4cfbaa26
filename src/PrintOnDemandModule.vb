''' <summary>
''' What the module's classes share: the user's Word options as DoWordStartUp cached them (CloseWord
''' puts them back into Word), and unique names for the request files given to the print helpers.
''' </summary>
Module PrintOnDemandModule
    Public Structure WordAppSettings
        Public wordAppAutomationSecurity As Microsoft.Office.Core.MsoAutomationSecurity
        Public wordAppDisplayAlerts As Microsoft.Office.Interop.Word.WdAlertLevel
        Public wordAppOptionsCheckSpellingAsYouType As Boolean
        Public wordAppOptionsCheckGrammarAsYouType As Boolean
        Public wordAppOptionsCheckGrammarWithSpelling As Boolean
    End Structure

    Public m_WordSetting As WordAppSettings

    ''' <summary>A file name (no folder) that no other call gives, ending in .xml.</summary>
    Public Function GetUniqueXMLFileName() As String
        Return "PrintOnDemand_" & Guid.NewGuid().ToString("N") & ".xml"
    End Function
End Module
