' Stand-in for the InformationBox library (namespace InfoBox): only the members the module calls.
' InformationBox.Show is a plain modal WinForms box with the text, an OK button and, when asked, a
' "Do not show this again" check box whose state is handed back when the box closes, however it is
' closed.
Imports System.Windows.Forms

Namespace InfoBox
    Public Enum InformationBoxCheckBox
        Show = 1
    End Enum

    Public Enum InformationBoxOrder
        TopMost = 1
    End Enum

    Public NotInheritable Class InformationBox
        Public Shared Function Show(ByVal text As String, ByRef checkState As CheckState, ByVal title As String, ByVal icon As System.Drawing.Icon,
                                    ByVal checkBox As InformationBoxCheckBox, ByVal order As InformationBoxOrder) As DialogResult
            Using box As New Form, message As New Label, check As New CheckBox, ok As New Button
                box.Text = title
                box.FormBorderStyle = FormBorderStyle.FixedDialog
                box.MinimizeBox = False
                box.MaximizeBox = False
                box.ShowInTaskbar = False
                box.StartPosition = FormStartPosition.CenterScreen
                box.TopMost = (order = InformationBoxOrder.TopMost)
                box.AutoSize = True
                box.AutoSizeMode = AutoSizeMode.GrowAndShrink
                box.Padding = New Padding(12)

                Dim left As Integer = 12
                If icon IsNot Nothing Then
                    box.Icon = icon
                    Dim picture As New PictureBox With {.Image = icon.ToBitmap(), .SizeMode = PictureBoxSizeMode.AutoSize, .Location = New Drawing.Point(12, 12)}
                    box.Controls.Add(picture)
                    left = picture.Right + 12
                End If

                message.Text = text
                message.AutoSize = True
                message.MaximumSize = New Drawing.Size(400, 0)
                message.Location = New Drawing.Point(left, 12)
                box.Controls.Add(message)
                Dim top As Integer = Math.Max(message.Bottom, 44) + 12
                Dim right As Integer = Math.Max(message.Right, 200)

                If checkBox = InformationBoxCheckBox.Show Then
                    check.Text = "Do not show this again"
                    check.AutoSize = True
                    check.CheckState = checkState
                    check.Location = New Drawing.Point(left, top)
                    box.Controls.Add(check)
                    top = check.Bottom + 12
                    right = Math.Max(right, check.Right)
                End If

                ok.Text = "OK"
                ok.DialogResult = DialogResult.OK
                ok.Location = New Drawing.Point(right - ok.Width, top)
                box.Controls.Add(ok)
                box.AcceptButton = ok
                box.CancelButton = ok

                Dim result As DialogResult = box.ShowDialog()
                If checkBox = InformationBoxCheckBox.Show Then checkState = check.CheckState
                Return result
            End Using
        End Function
    End Class
End Namespace
