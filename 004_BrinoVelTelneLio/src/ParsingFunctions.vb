' Turns the advanced-import flag on or off and applies the parser license.
' SetAdvancedImportEnabled reads an encrypted key and the company name from the setup tables,
' decrypts the key, and writes Y or N to setupha.haenabled depending on whether the key names this
' company and has not yet expired. The two license methods pass a key to Sovren.License.SetLicense
' and stop at the first source that does not throw. The connection they receive must already be
' open.
Imports System.Web
Imports Telerik.Web.UI
Imports System.IO



Imports System.Data.SqlClient

Imports System.Web.Mail
Imports TSHAK.Components
Imports Persits.PDF

Public Class ParsingFunctions


#Region "Advanced Import"

    ''' <summary>
    ''' Returns True once the flag has been written, whether Y or N, so the result shows that the
    ''' update ran, not that the feature is enabled. It returns False, with a message in
    ''' pErrorString, only when an exception escapes the inner checks.
    ''' </summary>
    Public Shared Function SetAdvancedImportEnabled(pConString As String, pUserID As String, ByRef pErrorString As String) As Boolean
        Dim found As Boolean = False
        Dim myConnection As New SqlConnection(pConString)
        myConnection.Open()
        Try
            Dim myCon As New SqlConnection(pConString)
            myCon.Open()

            Dim mySovrenKey As String = FindSetupField("sovrencode", "setupha", myCon)
            Dim myCompany As String = TU(FindSetupField("companyname", "setup", myCon))
            Dim myKeyValues As String = ""


            If Len(Trim(mySovrenKey)) > 0 Then
                Try
                    myKeyValues = DecryptString(mySovrenKey, "<license-decryption-key>")
                    ' The decrypted key must read as company, asterisk, date. For
                    ' "ACME*12/31/2030" the part before the first asterisk, ACME, is compared with
                    ' the company name after both pass through TU. The text after the asterisk, up
                    ' to 100 characters, must parse as a date no earlier than today.
                    If InStr(myKeyValues, "*") > 0 Then
                        Dim myCompanyLC As String = TU(Microsoft.VisualBasic.Left(myKeyValues, InStr(myKeyValues, "*") - 1))
                        Dim myExpirationDateST As String = Trim(Microsoft.VisualBasic.Mid(myKeyValues, InStr(myKeyValues, "*") + 1, 100))
                        If Len(Trim(myCompanyLC)) > 0 And Microsoft.VisualBasic.IsDate(myExpirationDateST) Then
                            If TU(myCompanyLC) = myCompany Then
                                If CDate(myExpirationDateST) >= Today() Then
                                    found = True
                                Else
                                    found = False
                                End If
                            Else
                                found = False
                            End If
                        Else
                            'incorrect code
                            found = False
                        End If
                    Else
                        found = False
                    End If
                Catch ex As Exception
                    found = False
                End Try
            Else
                found = False
            End If
            ' Every outcome other than a matching, unexpired key writes N, so a removed or expired
            ' key switches the feature off on the next call.
            If Not found Then
                UpdateTableField("setupha", "haenabled", "N", myCon)
            Else
                'enable advanced import
                UpdateTableField("setupha", "haenabled", "Y", myCon)
            End If
            myCon.Close()
            Return True
        Catch ex As Exception
            pErrorString = "Error occurred while registering parsing software. " & FixEx(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sources are tried in a fixed order: the sovrenkey field of setupHA, then a sovren.lic file,
    ''' then pWebConfigLicense. The file name is appended directly to pAppPath, so pAppPath must end
    ''' with a path separator. Any exception from SetLicense moves on to the next source.
    ''' </summary>
    Public Shared Function RegisterSovrenLicense(pCon As SqlConnection, pAppPath As String, ByRef pWebConfigLicense As String) As Boolean
        Dim mysovrenkey As String = ""
        Dim mylic As New Sovren.License
        mysovrenkey = FindSetupField("sovrenkey", "setupHA", pCon)
        If Not mysovrenkey = "" Then
            'get it from setup table
            Try
                mylic.SetLicense(mysovrenkey)
                Return True
            Catch ex As Exception

            End Try


        End If
        Try 'try to set license with sovren.lic file
            mylic.SetLicense(pAppPath & "sovren.lic")
            Return True
        Catch ex As Exception

        End Try
        Try
            ' An empty web.config value ends the search with False.
            If Trim(pWebConfigLicense = "") Then
                Return False
            Else
                mylic.SetLicense(pWebConfigLicense)
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses only the setup-table key, with none of the file or web.config fallbacks. An empty field
    ''' or a SetLicense exception gives False.
    ''' </summary>
    Public Shared Function RegisterSovrenLicenseFromSetupTable(pCon As SqlConnection) As Boolean
        Dim mysovrenkey As String = ""
        Dim mylic As New Sovren.License
        mysovrenkey = FindSetupField("sovrenkey", "setupHA", pCon)
        If Not mysovrenkey = "" Then
            'get it from setup table
            Try
                mylic.SetLicense(mysovrenkey)
                Return True
            Catch ex As Exception

            End Try

        End If
        Return False
    End Function


#End Region

End Class
