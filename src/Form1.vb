''' <summary>
''' Lets the user pick a file and shows the text GWRead returns in the text box.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            TextBox1.Text = GWRead(OpenFileDialog1.FileName)
        End If
    End Sub
End Class
