Imports ElnetoShared.CYSUtil

''' <summary>
''' Reads the user's Word options, before the module changes them for printing, so that they can be
''' put back afterwards.
''' </summary>
Friend Class WordSettting
    Public WordOptions As WordAppSettings

    ''' <summary>Starts Word, reads its options into WordOptions and quits Word again.</summary>
    Public Sub GetUserWordSettings()
        Dim myWordApp As New Microsoft.Office.Interop.Word.Application

        WordOptions.wordAppAutomationSecurity = myWordApp.AutomationSecurity
        WordOptions.wordAppDisplayAlerts = myWordApp.DisplayAlerts
        WordOptions.wordAppOptionsCheckSpellingAsYouType = myWordApp.Options.CheckSpellingAsYouType
        WordOptions.wordAppOptionsCheckGrammarAsYouType = myWordApp.Options.CheckGrammarAsYouType
        WordOptions.wordAppOptionsCheckGrammarWithSpelling = myWordApp.Options.CheckGrammarWithSpelling

        myWordApp.Quit(False)
        Call YSUtil_DestroyComObject(myWordApp)
        myWordApp = Nothing
    End Sub
End Class
