' Host example: closes the message and information boxes that the module shows, as a person
' would, so that no run waits on them. It keeps their texts for the host to print and for tests
' to read.
Imports System.Windows.Forms

Public Module BoxCloser
    Private ReadOnly m_texts As New List(Of String)
    Private ReadOnly m_closing As New HashSet(Of Form)
    Private m_thread As Threading.Thread
    ''' <summary>When set, a box's check box is ticked before the box is closed.</summary>
    Public TickCheckBoxes As Boolean
    ''' <summary>Where each box's text is printed as it closes, if anywhere.</summary>
    Public Output As IO.TextWriter

    Public Function Shown() As List(Of String)
        SyncLock m_texts
            Return New List(Of String)(m_texts)
        End SyncLock
    End Function

    Public Sub Reset()
        Start()
        SyncLock m_texts
            m_texts.Clear()
        End SyncLock
        TickCheckBoxes = False
    End Sub

    Private Sub Start()
        If m_thread IsNot Nothing Then Return
        m_thread = New Threading.Thread(AddressOf Watch)
        m_thread.IsBackground = True
        m_thread.Start()
    End Sub

    Private Sub Watch()
        Do
            Threading.Thread.Sleep(100)
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If Not m_closing.Add(f) Then Continue For
                    f.BeginInvoke(New Action(Sub() CloseBox(f)))
                Next
            Catch ex As Exception
            End Try
        Loop
    End Sub

    Private Sub CloseBox(ByVal f As Form)
        Dim text As String = f.Text
        For Each field In f.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
            If field.FieldType Is GetType(String) Then text &= " | " & CStr(field.GetValue(f))
        Next
        For Each c As Control In AllControls(f)
            If c.Text <> "" Then text &= " | " & c.Text
            If TickCheckBoxes AndAlso TypeOf c Is CheckBox Then CType(c, CheckBox).Checked = True
        Next
        SyncLock m_texts
            m_texts.Add(text)
        End SyncLock
        If Output IsNot Nothing Then Output.WriteLine("[box closed] " & text)
        f.Close()
    End Sub

    Private Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each inner In AllControls(c)
                Yield inner
            Next
        Next
    End Function
End Module
