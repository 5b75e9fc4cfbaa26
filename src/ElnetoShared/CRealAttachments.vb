Namespace Global.ElnetoShared
    ''' <summary>
    ''' The attachments of a mail that are real files: hidden and inline parts (embedded images and
    ''' the like) are left out. Count collects them; Item then returns one by 0-based index.
    ''' </summary>
    Public Class CRealAttachments
        ''' <summary>Log section of the calling module.</summary>
        Public Section As String = ""
        Public olApp As Microsoft.Office.Interop.Outlook.Application

        Private m_attachments As New List(Of Redemption.RDOAttachment)

        Public Function Count(ByVal rdoMail As Redemption.RDOMail) As Integer
            Dim i As Integer
            Dim myAttachment As Redemption.RDOAttachment

            m_attachments.Clear()
            For i = 1 To rdoMail.Attachments.Count
                myAttachment = rdoMail.Attachments.Item(i)
                If Not myAttachment.Hidden Then
                    m_attachments.Add(myAttachment)
                End If
            Next

            Dim myLog As New CLog
            myLog.SaveMessage(Section, "CRealAttachments.Count", CStr(m_attachments.Count) & " of " & CStr(rdoMail.Attachments.Count) & " attachments are real", False)
            myLog = Nothing
            Return m_attachments.Count
        End Function

        ''' <summary>The real attachment at a 0-based index.</summary>
        Public Function Item(ByVal index As Integer) As Redemption.RDOAttachment
            Return m_attachments(index)
        End Function
    End Class
End Namespace
