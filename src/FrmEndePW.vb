''' <summary>
''' Password prompt that clears EndPW when the entered text equals it. The button click only
''' compares, but pressing Enter compares and then closes with OK.
''' </summary>
Public Class FrmEndePW

    Private Sub btnBeenden_Click(sender As Object, e As EventArgs) Handles btnBeenden.Click
        If txtPasswort.Text = EndPW Then
            EndPW = ""
        End If
    End Sub

    Private Sub FrmEndePW_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        txtPasswort.Focus()
    End Sub

    Private Sub FrmEndePW_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtPasswort.Text = ""
        txtPasswort.Focus()
    End Sub

    Private Sub txtPasswort_KeyDown(ByVal sender As Object,
     ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPasswort.KeyDown


        If e.KeyCode = Keys.Enter Then
            If txtPasswort.Text = EndPW Then
                EndPW = ""
            End If
            ' OK is returned whether or not the text matched, so only the cleared EndPW shows a
            ' match.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

End Class
