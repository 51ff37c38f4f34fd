' Turns a zip code and radius into a comma-separated list of nearby zip codes by calling an
' external zip code radius web service and reading its XML reply. The license key comes from the
' setup table. A missing key or any exception is logged, e-mailed to support and answered with a
' fixed user message. After a successful lookup, a second call to the service's account endpoint
' checks calls used and warns near certain thresholds. The database connection is opened only
' around each database step and is closed during web calls.
Imports System.Data.SqlClient
Imports BrinoVel.TelneLio.AllCRFunctions

Public Class Zipcodes
    ''' <summary>
    ''' Returns True with pZips filled, or False with pError set. pZips is appended to rather than
    ''' cleared, so any text it holds on entry stays at the front of the list.
    ''' </summary>
    Public Shared Function GetZipCodeList(ByVal pZipCode As String, ByVal pRadius As Integer, ByVal pUnits As String, ByRef pZips As String, ByRef pError As String, ByVal pConnectionString As String, ByVal pUserid As String) As Boolean

        Try
            pError = ""
            Dim call_url As String
            Dim radius2 As Integer
            Dim documentXML As System.Xml.XmlDocument
            Dim list As System.Xml.XmlNodeList
            Dim con As New SqlConnection(pConnectionString)
            con.Open()
            ' The key lookup needs an open connection, which is closed again before any web
            ' request.
            Dim licensekey As String = FindSetupField("ZipCodeKey", "setup", con, "")
            con.Close()
            ' An empty key stops the lookup before any web call is made.
            If Len(licensekey) = 0 Then
                pError = "Zip codes are updating, please try again tomorrow or call customer support: (800) 555-0100. Thank you."
                con.Open()
                WriteLogCon("No license key found for zip codes. ", pUserid, con)
                SendCREmail(FindSetupField("fromemail", "setup", con, ""), "support@vendor.example", "Zipwise Error", "No license key found for zip codes.", con, "SYSTEM", True, Nothing, "", "", AllCRFunctions.EmailFormat.HTML)
                con.Close()
                Return False
            End If

            ' A kilometers radius is converted to miles, and any other units value is used as
            ' miles.
            If TU(pUnits) = "KILOMETERS" Then
                ' The Double result is rounded to Integer on assignment. Example: 10 km becomes
                ' 6.21 and then 6, and 80 km becomes 49.7 and then 50.
                radius2 = ConvertKilometersToMiles(pRadius)
            Else
                radius2 = pRadius
            End If

            ' Together with the next check this keeps the radius within 1 to 50 miles. Example:
            ' 100 km becomes 62, which is clamped to 50.
            If radius2 > 50 Then
                radius2 = 50 'over 50 takes too long to process, the form will timeout
            End If

            If radius2 < 1 Then
                radius2 = 1 'handle 0 entries
            End If
            ' "radius.php" is appended directly to the configured base URL, so that setting must
            ' end with a path separator.
            call_url = My.Settings.ZipCodeServiceURL + "radius.php?key=" + licensekey + "&zip=" + Trim(pZipCode) + "&radius=" + radius2.ToString

            Dim result
            Dim myClient As New Net.WebClient

            ' A network or HTTP failure throws here and is handled by the catch below.
            result = myClient.DownloadString(call_url)
            documentXML = New System.Xml.XmlDocument
            ' With no resolver, the parser fetches no external DTDs or entities while loading the
            ' reply.
            documentXML.XmlResolver = Nothing
            documentXML.LoadXml(result)
            ' Matches zip elements at any depth of the reply.
            list = documentXML.GetElementsByTagName("zip")

            If list.Count = 0 Then
                ' no proper return (all should be listed) so just return back the current zipcode
                pError = documentXML.InnerText
                pZips = Trim(pZipCode)
                Return False
            End If

            For Each x As System.Xml.XmlNode In list
                If x.Name = "zip" Then
                    ' Example: a reply with zips 10001 and 10002 gives "10001,10002".
                    If pZips = "" Then
                        pZips = x.InnerText
                    Else
                        pZips = pZips & "," & x.InnerText
                    End If
                End If
            Next

            ' no blank recs - if the zip is not in their DB, like admin changed the global units from miles to KM, then some will error
            If pZips = "" Then pZips = Trim(pZipCode)

            con.Open()
            ' This call is inside the Try, so if the usage check throws, the method returns False
            ' even though pZips is already filled.
            CheckUsage(licensekey, pUserid, con)
            con.Close()

            Return True
        Catch ex As Exception
            pError = "Zip codes are updating, please try again tomorrow or call customer support: (800) 555-0100. Thank you."
            ' A fresh connection is used because the state of con is unknown at the point of
            ' failure. An exception while logging or e-mailing here propagates to the caller.
            Dim errCon As New SqlConnection(pConnectionString)
            errCon.Open()
            WriteLogCon(FixEx(ex), pUserid, errCon)
            SendCREmail(FindSetupField("fromemail", "setup", errCon, ""), "support@vendor.example", "Zipwise Error", ex.Message.ToString, errCon, pUserid, True, Nothing, "", "", AllCRFunctions.EmailFormat.HTML)
            errCon.Close()
            Return False
        End Try

    End Function

    Public Shared Function ConvertMilesToKilometers(ByVal miles As Double) As Double
        ' Multiplies by the international mile length in kilometers. Example: 5 miles gives
        ' 8.04672 km.
        Return miles * 1.609344
    End Function

    Public Shared Function ConvertKilometersToMiles(ByVal kilometers As Double) As Double
        ' Uses the reciprocal factor. Example: 10 km gives 6.21371192 miles.
        Return kilometers * 0.621371192
    End Function

    ''' <summary>
    ''' Fetches the account XML, reads calls_used and warns once when the count sits just below 50,
    ''' 500, 2500 or 5000. Non-numeric text makes Convert.ToInt32 throw to the caller.
    ''' </summary>
    Private Shared Sub CheckUsage(ByVal licenseKey As String, ByVal pUserid As String, ByVal pCon As SqlConnection)
        Dim call_url As String = My.Settings.ZipCodeServiceURL + "accountinfo.php?key=" + licenseKey + "&format=xml"
        Dim result
        Dim myClient As New Net.WebClient
        Dim documentXML As System.Xml.XmlDocument
        Dim list As System.Xml.XmlNodeList

        result = myClient.DownloadString(call_url)
        documentXML = New System.Xml.XmlDocument
        documentXML.XmlResolver = Nothing
        documentXML.LoadXml(result)
        list = documentXML.GetElementsByTagName("calls_used")

        For Each x As System.Xml.XmlNode In list
            If x.Name = "calls_used" Then
                Dim ci As Integer = Convert.ToInt32(x.InnerText)
                ' The bounds are exclusive, so warnings fire for 46–49, 491–499, 2491–2499 and
                ' 4951–4999. Example: 497 warns, while 500 does not.
                If (ci > 45 And ci < 50) OrElse (ci > 490 And ci < 500) OrElse (ci > 2490 And ci < 2500) OrElse (ci > 4950 And ci < 5000) Then
                    Dim s As String = "Approaching Zipwise call limit. Calls used is: " & ci.ToString() & "."
                    WriteLogCon(s, pUserid, pCon)
                    SendCREmail(FindSetupField("fromemail", "setup", pCon, ""), "support@vendor.example", "Zipwise Error", s, pCon, pUserid, True, Nothing, "", "", AllCRFunctions.EmailFormat.HTML)
                    ' Stops after the first warning, so at most one log entry and one e-mail are
                    ' produced per call.
                    Return
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Posts the document's InnerXml as a UTF-8 body and returns the parsed reply on HTTP 200. Any
    ''' other outcome, including any exception, returns Nothing. This is an instance method, unlike
    ''' the others in the class.
    ''' </summary>
    Function PostXMLTransaction(ByVal v_strURL As String, ByVal v_objXMLDoc As System.Xml.XmlDocument) As System.Xml.XmlDocument

        Dim objWebRequest As System.Net.HttpWebRequest             '--Will Hold Our Request Object
        Dim objWebResponse As System.Net.HttpWebResponse = Nothing
        Dim strTransactionRequest As String = ""
        Dim strResponse As Object
        Dim byteDataArray() As Byte
        Dim objXML As System.Xml.XmlDocument
        Dim objXMLTextReader As System.Xml.XmlTextReader
        Dim objRequestStream As IO.Stream = Nothing
        Dim objResponseStream As IO.Stream = Nothing

        strResponse = "" ' Initialize Response Object

        objXML = Nothing

        '--Convert the XML Content to String Format
        strTransactionRequest = v_objXMLDoc.InnerXml

        ' The loop body ends in Return, so exactly one request is made per call.
        While 1 = 1

            objWebRequest = System.Net.WebRequest.Create(v_strURL)       '-- Initialize the Request Object

            Try
                '--Convert Our Request String into a Byte Array
                byteDataArray = System.Text.Encoding.UTF8.GetBytes(strTransactionRequest)

                '--Set Request Method to POST and set ContentType
                objWebRequest.Method = "POST"
                ' The length is taken from the encoded bytes, so multi-byte UTF-8 characters are
                ' counted correctly.
                objWebRequest.ContentLength = byteDataArray.Length
                objWebRequest.ContentType = "text/xml; encoding='utf-8'"
                '--Create Our Request Stream
                objRequestStream = objWebRequest.GetRequestStream()
                objRequestStream.Write(byteDataArray, 0, byteDataArray.Length)
                objRequestStream.Close()

                '--Retrieve Request Response
                objWebResponse = objWebRequest.GetResponse()
                ' GetResponse throws on error status codes, and a non-200 success leaves objXML as
                ' Nothing.
                If objWebResponse.StatusCode = Net.HttpStatusCode.OK Then
                    objResponseStream = objWebResponse.GetResponseStream()
                    objXMLTextReader = New Xml.XmlTextReader(objResponseStream)
                    ' The reader and the document both have resolvers disabled, so no external
                    ' resources are fetched while parsing.
                    objXMLTextReader.XmlResolver = Nothing
                    Dim xmldoc As New System.Xml.XmlDocument
                    xmldoc.XmlResolver = Nothing
                    xmldoc.Load(objXMLTextReader)
                    objXML = xmldoc
                    objXMLTextReader.Close()
                End If
                objWebResponse.Close()

            Catch ex As Exception
                'don't really do anything with the exception
            Finally
                '--Clean-up
                If objRequestStream IsNot Nothing Then objRequestStream.Close()
                ' Whatever was opened is closed in Finally, whether or not the request succeeded.
                If objResponseStream IsNot Nothing Then objResponseStream.Close()
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objXMLTextReader = Nothing
                objRequestStream = Nothing
                objResponseStream = Nothing
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try

            '--Return Servers Response
            Return objXML
        End While

    End Function

End Class
