Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
''' <summary>
''' The ComClass attribute exposes the class to COM under the same class, interface and events
''' identifiers that the constants below repeat, so the two must be changed together.
''' </summary>
<Microsoft.VisualBasic.ComClass("E9365DBF-90BC-4484-9115-0D570A6F3AEE", "73498E56-6381-4a3e-BA31-1B75908F37CC", "6D2F31A8-E58E-4969-9399-887AA98EDD7B")> _
Public Class Cryptography

    Public Const ClassId As String = "E9365DBF-90BC-4484-9115-0D570A6F3AEE"
    Public Const InterfaceId As String = "73498E56-6381-4a3e-BA31-1B75908F37CC"
    Public Const EventsId As String = "6D2F31A8-E58E-4969-9399-887AA98EDD7B"

    ''' <summary>
    ''' Reverses EncryptString: the Base64 text is decoded, run through a DES decryptor built from
    ''' the same key bytes, and read back as UTF-8. Any failure inside the Try, such as text that is
    ''' not Base64 or a wrong key, returns the input unchanged.
    ''' </summary>
    Function DecryptString(ByVal Value As String, Optional ByVal Key As String = "") As String
        Dim cryptoProvider As New DESCryptoServiceProvider
        Dim inputByteArray() As Byte
        ' An empty key falls back to the same default that EncryptString uses, so the two stay
        ' paired. DES takes exactly 8 key and IV bytes, and ASCII gives one byte per character, so
        ' a key of any other length fails here, outside the Try.
        If Key.Length = 0 Then Key = "YOUR_KEY"
        cryptoProvider.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Key)
        cryptoProvider.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(Key)
        Dim xform As System.Security.Cryptography.ICryptoTransform = cryptoProvider.CreateDecryptor
        Dim ms As System.IO.MemoryStream
        Dim cs As System.Security.Cryptography.CryptoStream
        Try
            inputByteArray = Convert.FromBase64String(Value)
            ms = New System.IO.MemoryStream()
            cs = New System.Security.Cryptography.CryptoStream(ms, xform, System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            cs.Close()
        Catch ex As Exception
            Return Value
        End Try
        Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
    End Function
    ''' <summary>
    ''' The output is Base64 of whole 8-byte DES blocks after padding. A 5-byte UTF-8 input pads to
    ''' 8 bytes and gives 12 characters, and an empty string still yields one padded block.
    ''' </summary>
    Function EncryptString(ByVal Value As String, Optional ByVal Key As String = "") As String
        Dim cryptoProvider As New DESCryptoServiceProvider
        Dim inputByteArray() As Byte
        If Key.Length = 0 Then Key = "YOUR_KEY"
        cryptoProvider.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Key)
        cryptoProvider.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(Key)
        Dim xform As System.Security.Cryptography.ICryptoTransform = cryptoProvider.CreateEncryptor
        inputByteArray = System.Text.Encoding.UTF8.GetBytes(Value)
        Dim ms As New System.IO.MemoryStream()
        Dim cs As New System.Security.Cryptography.CryptoStream(ms, xform, System.Security.Cryptography.CryptoStreamMode.Write)
        cs.Write(inputByteArray, 0, inputByteArray.Length)
        cs.FlushFinalBlock()
        cs.Close()
        Return Convert.ToBase64String(ms.ToArray)
    End Function
    ''' <summary>
    ''' Base64 from EncryptString can contain '+', '/' and '=', which this turns into percent
    ''' escapes for use in a URL; UrlDecode undoes the encoding.
    ''' </summary>
    Public Function UrlEncode(ByVal InString As String) As String
        Return System.Web.HttpUtility.UrlEncode(InString)
    End Function
    Public Function UrlDecode(ByVal InString As String) As String
        Return System.Web.HttpUtility.UrlDecode(InString)
    End Function
End Class
