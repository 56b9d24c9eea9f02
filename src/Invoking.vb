' Sets or appends a TextBox's text from any thread, re-posting the call onto the control's owning
' thread when required.
Imports System.Windows.Forms

Friend Class Invoking

    Private Delegate Sub AddToTextBoxDelegate(ByVal Control As TextBox, ByVal msg As String, ByVal AppendText As Boolean)

    Public Sub TextBox(ByVal TextBoxControl As TextBox, ByVal Text As String, Optional ByVal AppendText As Boolean = False)
        If TextBoxControl.InvokeRequired Then
            ' The delegate targets this same method, so the queued call re-enters it on the UI
            ' thread, where InvokeRequired is false.
            Dim d As New AddToTextBoxDelegate(AddressOf TextBox)
            If AppendText Then
                ' BeginInvoke returns without waiting for the update.
                TextBoxControl.BeginInvoke(d, New Object() {TextBoxControl, Text, True})
            Else
                TextBoxControl.BeginInvoke(d, New Object() {TextBoxControl, Text, False})
            End If
        Else
            Try
                If AppendText Then
                    TextBoxControl.AppendText(Text)
                Else
                    TextBoxControl.Text = Text
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
