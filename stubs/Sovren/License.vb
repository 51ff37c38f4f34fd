' Stand-in for the résumé parser's licence class, which no package registry serves. It is a licence
' check: this stand-in accepts no licence, whatever it is given, so every SetLicense call throws.

Public Class License
    Public Sub SetLicense(ByVal licenseText As String)
        Throw New InvalidOperationException("The parser licence was refused.")
    End Sub
End Class
