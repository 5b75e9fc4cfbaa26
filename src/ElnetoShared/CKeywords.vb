Namespace Global.ElnetoShared
    ''' <summary>
    ''' Splits KeywordList at KeywordListDelimiter into phrases, trimmed, empty ones left out.
    ''' </summary>
    Public Class CKeywords
        Public KeywordListDelimiter As String = ";"
        Public KeywordList As String = ""

        Public Function PhraseCount() As Integer
            Return Phrases().Count
        End Function

        ''' <summary>The phrase at a 0-based index.</summary>
        Public Function PhraseItem(ByVal index As Integer) As String
            Return Phrases()(index)
        End Function

        Private Function Phrases() As List(Of String)
            Dim myPhrases As New List(Of String)
            Dim sPhrase As String
            For Each sPhrase In Split(KeywordList, KeywordListDelimiter)
                If Trim(sPhrase) <> "" Then
                    myPhrases.Add(Trim(sPhrase))
                End If
            Next
            Return myPhrases
        End Function
    End Class
End Namespace
