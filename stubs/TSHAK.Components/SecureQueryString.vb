' Stand-in for the TSHAK.Components secure query-string component, which no package registry serves.
' Written from this project's callers: name/value pairs are set through the default property, and
' ToString gives them encrypted (AES under a key derived from the given key bytes, or from this
' component's own default key) as URL-safe Base64 text.

Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text

Public Class SecureQueryString
    Private ReadOnly _values As New NameValueCollection()
    Private ReadOnly _key As Byte()

    Public Sub New()
        Me.New(Encoding.UTF8.GetBytes("TSHAK.Components.SecureQueryString"))
    End Sub

    Public Sub New(ByVal key As Byte())
        _key = key
    End Sub

    Default Public Property Item(ByVal name As String) As String
        Get
            Return _values(name)
        End Get
        Set(ByVal value As String)
            _values(name) = value
        End Set
    End Property

    ''' <summary>The pairs as "name=value&amp;...", encrypted and Base64url-encoded.</summary>
    Public Overrides Function ToString() As String
        Dim plain = String.Join("&", _values.AllKeys.Select(Function(k) k & "=" & _values(k)))
        Using aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(_key)
            End Using
            aes.GenerateIV()
            Dim data = Encoding.UTF8.GetBytes(plain)
            Dim cipher = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function
End Class
