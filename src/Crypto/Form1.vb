Namespace Crypto
Public Class Form1

    ''' <summary>
    ''' Picks the encoder by CheckBox1: checked sends TextBox1 through E_PWString, unchecked through
    ''' E_String, and the result replaces TextBox2.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        If CheckBox1.Checked Then
            TextBox2.Text = E_PWString(TextBox1.Text)
        Else
            TextBox2.Text = E_String(TextBox1.Text)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same CheckBox1 test as Button1 to pick D_PWString or D_String, so the box state
    ''' that chose an encoder also picks its decoder.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        If CheckBox1.Checked Then
            TextBox2.Text = D_PWString(TextBox1.Text)
        Else
            TextBox2.Text = D_String(TextBox1.Text)
        End If

    End Sub

End Class
End Namespace
