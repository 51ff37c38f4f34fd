Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Partial Public Class AllCRFunctions
    ''' <summary>
    ''' Notifies the next pending group of offer letter approvers. It reads every approval row for
    ''' the offer in approval order, skips rows already answered, and emails each approver in the
    ''' first unanswered approval order. The history row is written only for the first of those
    ''' approvers. Nothing is sent unless Approval is YES.
    ''' </summary>
    Public Shared Sub EmailNextOLApprover(ByVal WhichSeq As String, ByVal ConString As String, ByRef con As SqlClient.SqlConnection, ByRef conX As SqlClient.SqlConnection, ByVal UserName As String, ByVal Approval As String, ByVal Users As Hashtable, ByVal JustApproved As String, ByVal PhysPath As String)
        ' A blank sequence means there is no offer to look up, so the sub returns before running
        ' any query.
        If Len(Trim(WhichSeq)) <= 0 Then Exit Sub
        Dim WhichWhere As String = GetOLApprovalListCon(WhichSeq, con, conX)
        Dim DSx As SqlClient.SqlCommand
        ' Ordering by approvalorder puts the lowest pending order first, so the loop can stop as
        ' soon as the order changes. Within one order, response desc and approver keep the
        ' sequence stable.
        DSx = New SqlClient.SqlCommand("select ola.seq, ola.response, ola.approvalorder,ola.approver,ol.requestedby,ol.applnum,ol.offerreq from offerletterapprovals ola inner join offerletter ol on ola.olseq=ol.seq where ola.olseq=@OLSeq order by ola.approvalorder, ola.response desc, ola.approver", con)
        DSx.Parameters.AddWithValue("@OLSeq", WhichSeq)
        Dim DR As SqlClient.SqlDataReader
        Dim BaseS As String
        Dim BaseC As String
        ' The reader keeps con busy until the Finally closes it, so every lookup, email and insert
        ' inside the loop goes through conX instead.
        DR = DSx.ExecuteReader
        Try
        If DR.HasRows = True Then
            ' -1 means no pending row has been seen yet. Afterwards it holds the approval order of
            ' the group being notified.
            Dim LastApprovalNum As Integer = -1
            Do While DR.Read
                ' Rows whose response is already YES or NO are passed over without touching
                ' LastApprovalNum. For example, with rows order1 YES, order2 pending A, order2
                ' pending B and order3 pending C, A and B are emailed and the loop stops at C.
                If TU(FN(DR, "response")) <> "YES" And TU(FN(DR, "response")) <> "NO" Then
                    If LastApprovalNum = -1 Then
                        ' When Approval is not YES, no email is sent, but LastApprovalNum is still
                        ' set below. The loop therefore still stops at the next approval order.
                        If TU(Approval) = "YES" Then
                            Try
                                ' The sender is the user behind JustApproved when that is given,
                                ' and otherwise the user who requested the offer.
                                If Len(Trim(JustApproved)) > 0 Then
                                    BaseS = FindUserFromEmail(JustApproved, conX)
                                Else
                                    BaseS = FindUserFromEmail(FN(DR, "requestedby"), conX)
                                End If
                                ' If the approver has a crdelegate set, the email goes to the
                                ' delegate's address instead of the approver's.
                                If Len(Trim(FUFCon("crdelegate", TU(FN(DR, "approver")), conX))) > 0 Then
                                    BaseC = FindUserEmail(FUFCon("crdelegate", TU(FN(DR, "approver")), conX), conX)
                                Else
                                    BaseC = FindUserEmail(FN(DR, "approver"), conX)
                                End If
                                SendCREmailCon(BaseS, BaseC, OfferLetterEmailSubject(FN(DR, "seq"), FN(DR, "approver"), UserName, ConString, JustApproved), OfferLetterEmail(FN(DR, "seq"), FN(DR, "approver"), UserName, ConString, JustApproved, PhysPath), conX, UserName, True, Nothing, "H")
                                ' The history text names the requisition and its descr only when
                                ' offerreq is filled in. Otherwise it uses a shorter form, and
                                ' ReqCode gets whatever TU returns for the blank value.
                                If Len(Trim(FN(DR, "offerreq"))) > 0 Then
                                    Dim InsertAppt As New SqlClient.SqlCommand("insert apphistory(applnum,statuscode,histdate,reqcode,histtype,prettyhistory,changedby,changedate,changetime) values(@ApplNum,'',@HistDate,@ReqCode,@HistType,@PrettyHistory,@ChangedBy,@ChangeDate,@ChangeTime)", conX)
                                    InsertAppt.Parameters.AddWithValue("@ApplNum", FN(DR, "applnum"))
                                    InsertAppt.Parameters.AddWithValue("@HistDate", Today.ToString("MM/dd/yyyy"))
                                    InsertAppt.Parameters.AddWithValue("@ReqCode", TU(FN(DR, "offerreq")))
                                    InsertAppt.Parameters.AddWithValue("@HistType", "Offer approval sent to <B>" & FUFCon("username", FN(DR, "approver"), conX) & "</B> by <B>" & UserName & "</B> for req <B>" & TU(FN(DR, "offerreq")) & ": " & FindReqFieldCon(FN(DR, "offerreq"), "descr", conX) & "</B>")
                                    InsertAppt.Parameters.AddWithValue("@PrettyHistory", "Offer Letter approval sent to " & FUFCon("username", FN(DR, "approver"), conX) & " by " & UserName & " for req " & FN(DR, "offerreq") & ": " & FindReqFieldCon(FN(DR, "offerreq"), "descr", conX))
                                    InsertAppt.Parameters.AddWithValue("@ChangedBy", UserName)
                                    InsertAppt.Parameters.AddWithValue("@ChangeDate", Today.ToString("MM/dd/yyyy"))
                                    InsertAppt.Parameters.AddWithValue("@ChangeTime", TimeOfDay.ToString("T"))
                                    InsertAppt.ExecuteNonQuery()
                                Else
                                    Dim InsertAppt As New SqlClient.SqlCommand("insert apphistory(applnum,statuscode,histdate,reqcode,histtype,prettyhistory,changedby,changedate,changetime) values(@ApplNum,'',@HistDate,@ReqCode,@HistType,@PrettyHistory,@ChangedBy,@ChangeDate,@ChangeTime)", conX)
                                    InsertAppt.Parameters.AddWithValue("@ApplNum", FN(DR, "applnum"))
                                    InsertAppt.Parameters.AddWithValue("@HistDate", Today.ToString("MM/dd/yyyy"))
                                    InsertAppt.Parameters.AddWithValue("@ReqCode", TU(FN(DR, "offerreq")))
                                    InsertAppt.Parameters.AddWithValue("@HistType", "Offer approval sent to <B>" & FUFCon("username", FN(DR, "approver"), conX) & "</B> by <B>" & UserName & "</B>")
                                    InsertAppt.Parameters.AddWithValue("@PrettyHistory", "Offer Letter approval sent to " & FUFCon("username", FN(DR, "approver"), conX) & " by " & UserName)
                                    InsertAppt.Parameters.AddWithValue("@ChangedBy", UserName)
                                    InsertAppt.Parameters.AddWithValue("@ChangeDate", Today.ToString("MM/dd/yyyy"))
                                    InsertAppt.Parameters.AddWithValue("@ChangeTime", TimeOfDay.ToString("T"))
                                    InsertAppt.ExecuteNonQuery()
                                End If
                            Catch ex As Exception
                                ' A failure in the lookup, the send or the insert is logged, and
                                ' the loop moves on to the next row rather than aborting.
                                WriteLogCon(ex, "System", conX)
                            End Try
                        End If
                    ElseIf DR.Item("approvalorder") = LastApprovalNum Then
                        If TU(Approval) = "YES" Then
                            Try
                                If Len(Trim(JustApproved)) > 0 Then
                                    BaseS = FindUserFromEmail(JustApproved, conX)
                                Else
                                    BaseS = FindUserFromEmail(FN(DR, "requestedby"), conX)
                                End If
                                If Len(Trim(FUFCon("crdelegate", TU(FN(DR, "approver")), conX))) > 0 Then
                                    BaseC = FindUserEmail(FUFCon("crdelegate", TU(FN(DR, "approver")), conX), conX)
                                Else
                                    BaseC = FindUserEmail(FN(DR, "approver"), conX)
                                End If
                                SendCREmailCon(BaseS, BaseC, OfferLetterEmailSubject(FN(DR, "seq"), FN(DR, "approver"), UserName, ConString, JustApproved), OfferLetterEmail(FN(DR, "seq"), FN(DR, "approver"), UserName, ConString, JustApproved, PhysPath), conX, UserName, True, Nothing, "H")
                            Catch ex As Exception
                                WriteLogCon(ex, "System", conX)
                            End Try
                        End If
                    Else
                        ' The first pending row of a higher approval order ends the loop, so later
                        ' groups wait until this one has answered.
                        Exit Do
                    End If
                    ' Late-bound assignment from the reader. The next pending row is compared
                    ' against this value.
                    LastApprovalNum = DR.Item("approvalorder")
                End If
            Loop
        End If
        Finally
            ' Closing the reader in Finally frees con even when a read or comparison throws.
            DR.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Decrypts TS with DecryptString and returns the text before the first "*", trimmed. For
    ''' "abc*std*xyz" it returns "abc".
    ''' </summary>
    Public Shared Function FindVSLCompany(ByVal TS As String) As String
        FindVSLCompany = ""
        Try
            Dim Temp As String = DecryptString(TS, "YOUR-24-CHAR-LICENSE-KEY")
            ' With no "*", InStr gives 0 and Left(Temp, -1) throws. The empty Catch then leaves
            ' the result "", which is also the result when decryption fails.
            FindVSLCompany = Trim(Left(Temp, InStr(Temp, "*") - 1))
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the middle "*"-separated field of the decrypted text, passed through TU. For
    ''' "abc*std*xyz" it returns TU("std").
    ''' </summary>
    Public Shared Function FindVSLLevel(ByVal TS As String) As String
        FindVSLLevel = ""
        Try
            Dim Temp As String = DecryptString(TS, "YOUR-24-CHAR-LICENSE-KEY")
            ' Drops everything up to and including the first "*". The length of 10000 simply takes
            ' the rest of the string.
            Temp = Trim(Mid(Temp, InStr(Temp, "*") + 1, 10000))
            FindVSLLevel = TU(Left(Temp, InStr(Temp, "*") - 1))
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the text after the second "*" of the decrypted value. For "abc*std*xyz" it returns
    ''' "xyz", and any decrypt error gives "".
    ''' </summary>
    Public Shared Function FindVSLProduct(ByVal TS As String) As String
        FindVSLProduct = ""
        Try
            Dim Temp As String = DecryptString(TS, "YOUR-24-CHAR-LICENSE-KEY")
            Temp = Trim(Mid(Temp, InStr(Temp, "*") + 1, 10000))
            ' If either "*" is missing, InStr returns 0 and Mid starts at 1, so the text is kept
            ' as it is rather than raising an error.
            Temp = Trim(Mid(Temp, InStr(Temp, "*") + 1, 10000))
            FindVSLProduct = Temp
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Builds HowLong characters picked by RNGCryptoServiceProvider from an alphabet chosen by
    ''' length. Only a length of 24 draws from the set that includes symbols.
    ''' </summary>
    Public Shared Function CreateRandomKey(ByVal HowLong As Integer) As String
        Dim StringX As String = ""
        Dim StringY As String
        ' The 24 alphabet has 74 characters, but j is at most 71 below, so only the first 71
        ' (letters, digits and !@#$%^&*( ) can appear.
        If HowLong = 24 Then
            StringY = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789abcdefghijklmnopqrstuvwxyz!@#$%^&*()AB"
        Else
            StringY = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789AB"
        End If
        Dim Rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim RandomBytes(3) As Byte
        For i As Integer = 1 To HowLong
            Dim j As Integer
            Rng.GetBytes(RandomBytes)
            If HowLong = 24 Then
                ' Four random bytes form a UInt32. Mod 71 plus 1 gives a 1-based Mid index from 1
                ' to 71. For example, 150 mod 71 = 8, so j is 9 and picks "I".
                j = CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod 71UI) + 1
            Else
                ' Mod 35 plus 1 gives 1 to 35, which covers A–Z and the digits 0–8 of the shorter
                ' alphabet.
                j = CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod 35UI) + 1
            End If
            ' Mid is 1-based, which is why the +1 is needed on j. The Trim leaves this alphabet
            ' unchanged because it has no spaces.
            StringX = StringX & Mid(Trim(StringY), j, 1)
        Next i
        Return StringX
    End Function
    ''' <summary>
    ''' Returns HowLong characters taken from a digit string. Each character comes from a fresh
    ''' 4-byte random value.
    ''' </summary>
    Public Shared Function CreateRandomNumber(ByVal HowLong As Integer) As String
        Dim StringX As String = ""
        Dim StringY As String = "0123456789123"
        Dim Rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim RandomBytes(3) As Byte
        For i As Integer = 1 To HowLong
            Dim j As Integer
            Rng.GetBytes(RandomBytes)
            ' j runs from 1 to 11, so the result uses "0"–"9" plus the eleventh character "1". For
            ' example, 25 mod 11 = 3, so j is 4 and picks "3".
            j = CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod 11UI) + 1
            StringX = StringX & Mid(Trim(StringY), j, 1)
        Next i
        Return StringX
    End Function
    ''' <summary>
    ''' Builds a password from the sspwdscheme template in setupcareers. With no template it returns
    ''' six random digits.
    ''' </summary>
    Public Shared Function CreateSSPassword(ByVal ConString As String, ByVal FirstName As String, ByVal LastName As String, ByVal SSN As String, ByVal HomeState As String, ByVal HomeZip As String) As String
        CreateSSPassword = ""
        Dim SSPwdScheme As String = FindSetupField("sspwdscheme", "setupcareers", ConString, "")
        ' The empty-scheme branch assigns to the function name and falls through to End Function,
        ' which returns that value.
        If Len(Trim(SSPwdScheme)) <= 0 Then
            CreateSSPassword = CreateRandomNumber(6)
        Else
            SSPwdScheme = Replace(SSPwdScheme, "{FirstName}", TU(Replace(FirstName, "'", "")))
            SSPwdScheme = Replace(SSPwdScheme, "{LastName}", TU(Replace(LastName, "'", "")))
            ' {FirstInitial} and {Last4SSN} are replaced only when their source has enough
            ' non-blank characters. Otherwise the token text stays literally in the result.
            If Len(Trim(FirstName)) >= 1 Then SSPwdScheme = Replace(SSPwdScheme, "{FirstInitial}", Left(Replace(FirstName, "'", ""), 1))
            ' The length check uses the trimmed SSN, but Right takes the last four characters of
            ' the raw value. Any spaces that come through are removed by the final Replace.
            If Len(Trim(SSN)) >= 4 Then SSPwdScheme = Replace(SSPwdScheme, "{Last4SSN}", Right(SSN, 4))
            SSPwdScheme = Replace(SSPwdScheme, "{Random#2}", CreateRandomNumber(2))
            SSPwdScheme = Replace(SSPwdScheme, "{Random#4}", CreateRandomNumber(4))
            SSPwdScheme = Replace(SSPwdScheme, "{Random8}", CreateRandomKey(8))
            SSPwdScheme = Replace(SSPwdScheme, "{HomeState}", Replace(HomeState, "'", ""))
            SSPwdScheme = Replace(SSPwdScheme, "{HomeZip}", Replace(HomeZip, "'", ""))
            ' All spaces are stripped last, so spaces in names, the state or the ZIP code never
            ' reach the password.
            Return Replace(SSPwdScheme, " ", "")
        End If
    End Function
    ''' <summary>
    ''' Same template logic as CreateSSPassword, but the scheme is read through an already open
    ''' connection instead of a connection string.
    ''' </summary>
    Public Shared Function CreateSSPasswordCon(ByRef con As SqlClient.SqlConnection, ByVal FirstName As String, ByVal LastName As String, ByVal SSN As String, ByVal HomeState As String, ByVal HomeZip As String) As String
        CreateSSPasswordCon = ""
        Dim SSPwdScheme As String = FindSetupField("sspwdscheme", "setupcareers", con, "")
        If Len(Trim(SSPwdScheme)) <= 0 Then
            CreateSSPasswordCon = CreateRandomNumber(6)
        Else
            SSPwdScheme = Replace(SSPwdScheme, "{FirstName}", TU(Replace(FirstName, "'", "")))
            SSPwdScheme = Replace(SSPwdScheme, "{LastName}", TU(Replace(LastName, "'", "")))
            If Len(Trim(FirstName)) >= 1 Then SSPwdScheme = Replace(SSPwdScheme, "{FirstInitial}", Left(Replace(FirstName, "'", ""), 1))
            If Len(Trim(SSN)) >= 4 Then SSPwdScheme = Replace(SSPwdScheme, "{Last4SSN}", Right(SSN, 4))
            SSPwdScheme = Replace(SSPwdScheme, "{Random#2}", CreateRandomNumber(2))
            SSPwdScheme = Replace(SSPwdScheme, "{Random#4}", CreateRandomNumber(4))
            SSPwdScheme = Replace(SSPwdScheme, "{Random8}", CreateRandomKey(8))
            SSPwdScheme = Replace(SSPwdScheme, "{HomeState}", Replace(HomeState, "'", ""))
            SSPwdScheme = Replace(SSPwdScheme, "{HomeZip}", Replace(HomeZip, "'", ""))
            Return Replace(SSPwdScheme, " ", "")
        End If
    End Function
    ''' <summary>
    ''' Encrypts the UTF-16 bytes of strPlainText with TripleDES and returns the ciphertext as
    ''' Base64. The key and IV both come from strKey24 through PasswordDeriveBytes.
    ''' </summary>
    Public Shared Function EncryptString(ByVal strPlainText As String, ByVal strKey24 As String) As String
        Dim objDESprovider As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
        Dim objMemStrm As IO.MemoryStream
        Dim objCryptStrm As System.Security.Cryptography.CryptoStream
        Dim objPwdDrvd As System.Security.Cryptography.PasswordDeriveBytes
        Dim objKey As Byte()
        Dim bytSalt() As Byte
        Dim objUnicodeEncoding As New System.Text.UnicodeEncoding()
        Dim objByteASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim bytPlainText() As Byte

        bytPlainText = objUnicodeEncoding.GetBytes(strPlainText)
        objMemStrm = New IO.MemoryStream()
        ReDim bytSalt(0)
        ' The salt is a one-element byte array. DecryptString builds the same salt, because a
        ' different salt would derive a different key and IV.
        objPwdDrvd = New System.Security.Cryptography.PasswordDeriveBytes(strKey24, bytSalt)
        objKey = objPwdDrvd.GetBytes(24)
        objDESprovider.Key = objKey
        ' The IV is the next 8 bytes of the same derivation stream after the 24 key bytes.
        ' DecryptString must ask for 24 and then 8 in the same order to get matching values.
        objDESprovider.IV = objPwdDrvd.GetBytes(8)
        objCryptStrm = New System.Security.Cryptography.CryptoStream(objMemStrm, objDESprovider.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        objCryptStrm.Write(bytPlainText, 0, bytPlainText.Length)
        ' FlushFinalBlock writes the final padded block. Without it, the memory stream would lack
        ' the last block and decryption would fail.
        objCryptStrm.FlushFinalBlock()
        Return Convert.ToBase64String(objMemStrm.ToArray())
    End Function
    ''' <summary>
    ''' Reverses EncryptString. It decodes the Base64 text, derives the same key and IV from
    ''' strKey24, and decrypts. Malformed Base64 or a wrong key raises an exception to the caller,
    ''' which the FindVSL functions swallow.
    ''' </summary>
    Public Shared Function DecryptString(ByVal strCipherText As String, ByVal strKey24 As String) As String
        Dim objDESprovider As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
        Dim objMemStrm, objDecMemStrm As IO.MemoryStream
        Dim objCryptStrm As System.Security.Cryptography.CryptoStream
        Dim objPwdDrvd As System.Security.Cryptography.PasswordDeriveBytes
        Dim bytSalt() As Byte
        Dim objByteASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim bytDerivedKey() As Byte, objStreamWriter As IO.StreamWriter
        Dim objUnicodeEncoding As New System.Text.UnicodeEncoding()
        Dim bytCipherText() As Byte, strtmp As IO.StreamReader

        '    Convert Base64 encoded string to Byte Array
        bytCipherText = Convert.FromBase64String(strCipherText)
        '   Create Memory Streams
        objDecMemStrm = New IO.MemoryStream()
        objMemStrm = New IO.MemoryStream(bytCipherText)
        ReDim bytSalt(0)
        objPwdDrvd = New System.Security.Cryptography.PasswordDeriveBytes(strKey24, bytSalt)
        bytDerivedKey = objPwdDrvd.GetBytes(24)
        objDESprovider.Key = bytDerivedKey
        ' The key and IV are drawn in the same 24-then-8 order as in EncryptString.
        objDESprovider.IV = objPwdDrvd.GetBytes(8)
        '   Create CryptoStream to decrypt
        objCryptStrm = New System.Security.Cryptography.CryptoStream(objMemStrm, objDESprovider.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)
        '   Read decrypted characters from the feed
        '   Write them to the output stream
        objStreamWriter = New IO.StreamWriter(objDecMemStrm)
        ' The decrypted bytes pass through a StreamReader and StreamWriter with their default
        ' encoding. The final UnicodeEncoding decode then mirrors the UnicodeEncoding that
        ' EncryptString used on its input.
        strtmp = New IO.StreamReader(objCryptStrm)
        objStreamWriter.Write(strtmp.ReadToEnd())
        objStreamWriter.Flush()
        objCryptStrm.Clear()
        objDESprovider.Clear()
        '   Return string
        Return objUnicodeEncoding.GetString(objDecMemStrm.ToArray())
    End Function
    ''' <summary>
    ''' Percent-encodes every character not in sValidChars, writing a space as "+". For example, "a
    ''' b,c" becomes "a+b%2Cc". An empty input never assigns the result, so the function returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function URLEncode(ByVal sRawURL As String) As String
        Dim iLoop As Integer
        Dim sRtn As String = ""
        Dim sTmp As String
        Const sValidChars As String = _
        "1234567890" & _
        "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & _
        "abcdefghijklmnopqrstuvwxyz" & _
        ":/.?=_-$(){}~&"
        If Len(sRawURL) > 0 Then
            For iLoop = 1 To Len(sRawURL)
                sTmp = Mid$(sRawURL, iLoop, 1)
                If InStr(1, sValidChars, sTmp) = 0 Then
                    ' Asc gives the character code, Hex writes it in uppercase, and PadLeft keeps
                    ' two digits. A line feed (10) therefore becomes "%0A".
                    sTmp = "%" & Hex(Asc(sTmp)).PadLeft(2, "0"c)
                    ' Only a space produces exactly "%20", so this turns spaces into "+" and
                    ' leaves every other escape alone.
                    sTmp = Replace(sTmp, "%20", "+")
                End If
                sRtn = sRtn & sTmp
            Next
            ' Characters such as &, =, ? and / pass through unchanged.
            URLEncode = sRtn
        End If
    End Function
    ''' <summary>
    ''' Hashes the UTF-16 bytes of WhichString with SHA-1 and returns the 20-byte digest as a
    ''' 28-character Base64 string.
    ''' </summary>
    Public Shared Function HashString(ByVal WhichString As String) As String
        Dim uEncode As New System.Text.UnicodeEncoding()
        Dim bPassword As Byte() = uEncode.GetBytes(WhichString)
        Dim hash As New Security.Cryptography.SHA1CryptoServiceProvider()
        Dim bHash As Byte() = hash.ComputeHash(bPassword)
        ' The same input always yields the same text, so stored values can be compared by hashing
        ' the candidate the same way.
        Return Convert.ToBase64String(bHash)
    End Function
End Class
