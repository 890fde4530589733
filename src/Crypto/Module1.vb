Imports System.Security.Cryptography
Imports System.Text

Namespace Crypto
''' <summary>
''' Encrypts and decrypts strings with TripleDES in ECB mode, turning text into Base64 ciphertext
''' and back, and also resolves the program's data and base folders. The cipher functions form two
''' matched pairs: E_String with D_String, and E_PWString with D_PWString. Each pair derives its key
''' from its own fixed phrase, so text must be decrypted by the partner of the function that
''' encrypted it. On failure the first pair shows a message and closes Form1, while the second pair
''' stays silent; both return an empty string.
''' </summary>
Module Module1

    Public Function Data_Path() As String

        Dim Veri_Yolu As String = ""

        ' InStr returns the match position, or zero when absent, and VB treats any nonzero value
        ' as True. The branches are tried in order, so for "Microsoft Windows XP Professional"
        ' only the second one matches and LocalApplicationData is used.
        If InStr(LCase(My.Computer.Info.OSFullName), "windows 7") Then

            Veri_Yolu = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

        ElseIf InStr(LCase(My.Computer.Info.OSFullName), "xp") Then

            Veri_Yolu = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        ElseIf InStr(LCase(My.Computer.Info.OSFullName), "vista") Then

            Veri_Yolu = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

        Else

            ' Callers get this literal instead of a folder whenever no name matches, for example
            ' on a Windows 10 name.
            Veri_Yolu = "osnotsupported"

        End If

        Return Veri_Yolu

    End Function

    Public Function App_Path() As String

        Return AppDomain.CurrentDomain.BaseDirectory

    End Function

    Public Function E_String(ByVal E_Str As String) As String

        Dim TripleDESCSP As New TripleDESCryptoServiceProvider
        Dim sonuc As String
        Dim MD5CSP As New MD5CryptoServiceProvider

        Try
            ' MD5 yields 16 bytes, so TripleDES runs with a 16-byte key. This phrase must stay
            ' identical to the one in D_String or decryption fails.
            TripleDESCSP.Key = MD5CSP.ComputeHash(ASCIIEncoding.ASCII.GetBytes("The1278 rain%$)^ in Africa disa!+_ppears in the Sahara Desert"))
            ' ECB uses no IV, so the same plaintext always gives the same Base64 output, and
            ' D_String needs nothing stored beyond the ciphertext.
            TripleDESCSP.Mode = CipherMode.ECB

            Dim DESEncrypter As ICryptoTransform = TripleDESCSP.CreateEncryptor
            Dim Buffer As Byte() = Encoding.UTF8.GetBytes(E_Str)
            ' With the default PKCS7 padding the output is a multiple of 8 bytes, so 5 UTF-8 bytes
            ' become 8 bytes and then 12 Base64 characters.
            sonuc = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

        Catch ex As Exception

            MsgBox("There is a problem. Crypto will close!")
            ' Closing the form does not end this function; it still returns an empty string
            ' afterwards.
            Form1.Close()
            sonuc = ""

        End Try

        Return sonuc

    End Function

    Public Function D_String(ByVal D_Str As String) As String

        Dim sonuc As String
        Dim TripleDESCSP As New TripleDESCryptoServiceProvider
        Dim MD5CSP As New MD5CryptoServiceProvider

        Try
            TripleDESCSP.Key = MD5CSP.ComputeHash(ASCIIEncoding.ASCII.GetBytes("The1278 rain%$)^ in Africa disa!+_ppears in the Sahara Desert"))
            TripleDESCSP.Mode = CipherMode.ECB


            Dim DESDecrypter As ICryptoTransform = TripleDESCSP.CreateDecryptor
            ' Malformed Base64 throws here and lands in the Catch below.
            Dim Buffer As Byte() = Convert.FromBase64String(D_Str)
            sonuc = Encoding.UTF8.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

        Catch ex As Exception

            MsgBox("There is a problem. Crypto will close!")
            Form1.Close()
            sonuc = ""

        End Try


        Return sonuc

    End Function

    Public Function D_PWString(ByVal D_Str As String) As String

        Dim sonuc As String
        Dim TripleDESCSP As New TripleDESCryptoServiceProvider
        Dim MD5CSP As New MD5CryptoServiceProvider

        Try
            ' This phrase differs from the one in D_String, so text encrypted by E_PWString
            ' decrypts only here.
            TripleDESCSP.Key = MD5CSP.ComputeHash(ASCIIEncoding.ASCII.GetBytes("The1278 rain%$)^ in Afr*.//[]ica disa!+_ppears in the Sahara Desert"))
            TripleDESCSP.Mode = CipherMode.ECB


            Dim DESDecrypter As ICryptoTransform = TripleDESCSP.CreateDecryptor
            Dim Buffer As Byte() = Convert.FromBase64String(D_Str)
            sonuc = Encoding.UTF8.GetString(DESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

        Catch ex As Exception

            ' A failure and a decrypted empty string both return an empty string.
            sonuc = ""

        End Try

        Return sonuc

    End Function

    Public Function E_PWString(ByVal E_Str As String) As String

        Dim TripleDESCSP As New TripleDESCryptoServiceProvider
        Dim sonuc As String
        Dim MD5CSP As New MD5CryptoServiceProvider

        Try
            ' Must match the phrase in D_PWString exactly.
            TripleDESCSP.Key = MD5CSP.ComputeHash(ASCIIEncoding.ASCII.GetBytes("The1278 rain%$)^ in Afr*.//[]ica disa!+_ppears in the Sahara Desert"))
            TripleDESCSP.Mode = CipherMode.ECB

            Dim DESEncrypter As ICryptoTransform = TripleDESCSP.CreateEncryptor
            Dim Buffer As Byte() = Encoding.UTF8.GetBytes(E_Str)
            sonuc = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

        Catch ex As Exception

            sonuc = ""

        End Try

        Return sonuc

    End Function

End Module
End Namespace
