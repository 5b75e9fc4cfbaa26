' Stand-in for HookLibrary, the engine's keyboard hook: a keystroke is a key and its modifiers.
Namespace HookLibrary
    Public Class KeyStroke
        Public Property Key As System.Windows.Forms.Keys
        ''' <summary>Any of Keys.Control, Keys.Shift and Keys.Alt, or'd together.</summary>
        Public Property Modifiers As System.Windows.Forms.Keys

        Public Sub New()
        End Sub

        Public Sub New(ByVal key As System.Windows.Forms.Keys, ByVal modifiers As System.Windows.Forms.Keys)
            Me.Key = key
            Me.Modifiers = modifiers
        End Sub

        Public Function IsMatch(ByVal other As KeyStroke) As Boolean
            Return other IsNot Nothing AndAlso other.Key = Key AndAlso other.Modifiers = Modifiers
        End Function

        Public Overrides Function ToString() As String
            Dim text As String = ""
            If (Modifiers And System.Windows.Forms.Keys.Control) <> 0 Then text &= "Ctrl+"
            If (Modifiers And System.Windows.Forms.Keys.Shift) <> 0 Then text &= "Shift+"
            If (Modifiers And System.Windows.Forms.Keys.Alt) <> 0 Then text &= "Alt+"
            Return text & Key.ToString()
        End Function
    End Class
End Namespace
