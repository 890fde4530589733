''' <summary>
''' Drives Form1 through its controls and calls the helper functions directly. For each CheckBox1
''' state, Click encodes samples with Button1 and requires Button2 to decode them back. Other tests
''' fix D_PWString's output on non-cipher input and what App_Path and Data_Path return.
''' </summary>
Public Class CryptoTests

    ' Types the text into Form1, clicks the button and gives what lands in TextBox2.
    Private Shared Function Click(form As Form1, button As System.Windows.Forms.Button, input As String) As String
        form.TextBox1.Text = input
        button.PerformClick()
        Return form.TextBox2.Text
    End Function

    <Fact>
    Public Sub Form1ButtonsEncryptAndDecryptBackInBothModes()
        Using form As New Form1()
            ' PerformClick raises Click only when the button can be selected, which needs the form
            ' shown.
            form.Show()
            Dim ciphers As New List(Of String)
            For Each password In {False, True}
                form.CheckBox1.Checked = password
                For Each plain In {"Hello world", "Çok gizli şifre"}
                    Dim cipher = Click(form, form.Button1, plain)
                    Assert.NotEqual(plain, cipher)
                    Assert.Equal(plain, Click(form, form.Button2, cipher))
                    ciphers.Add(cipher)
                Next
            Next
            ' Two modes times two samples gives four ciphers, so any repeat fails this count.
            Assert.Equal(4, ciphers.Distinct().Count())
        End Using
    End Sub

    <Fact>
    Public Sub D_PWStringOfNoCipherGivesEmpty()
        Assert.Equal("", D_PWString("no cipher"))
    End Sub

    <Fact>
    Public Sub PathsNameTheAppFolderAndAnUnsupportedSystem()
        Assert.True(IO.File.Exists(IO.Path.Combine(App_Path(), "App.exe")))
        Assert.Equal("osnotsupported", Data_Path())
    End Sub

End Class
