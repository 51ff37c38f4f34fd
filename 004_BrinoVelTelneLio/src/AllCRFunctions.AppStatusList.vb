' Fills a ListBox with application statuses from the ST rows of the codetables table, keeping only
' the statuses whose n1 value admits at least one of the caller's roles. PopAppStatusList reads
' the rows into a SortedList keyed by description. After the connection is closed, it hands each
' entry to AddItemtoList. The list gets a blank first entry and ends with nothing selected.
Imports Telerik.Web.UI
Imports TSHAK.Components
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Web.Security.AntiXss
Imports System.Web.HttpUtility

Partial Public Class AllCRFunctions

#Region "Application Section Load Functions"

    ''' <summary>
    ''' Each role flag is a string that counts only when TU of it equals "Y". IsOverall narrows the
    ''' query to rows whose c1 is 'Y'. Items are appended, so anything already in Whichlist stays
    ''' ahead of the new entries.
    ''' </summary>
    Public Shared Sub PopAppStatusList(ByVal Whichlist As System.Web.UI.WebControls.ListBox, ByVal ConString As String, ByVal IsRecruiter As String, ByVal IsHM As String, ByVal IsEval As String, ByVal IsOverall As Boolean)

        ' The blank entry is added first, so it sits above every status entry added below.
        Whichlist.Items.Add("")

        Dim cmd As SqlClient.SqlCommand
        Dim mydatareader As SqlClient.SqlDataReader


        Dim myconnection As New SqlClient.SqlConnection(ConString)
        ' Keyed by descr with the trimmed code as the value. The keys set the final order and
        ' remove repeats by description, so when two codes share one description only the first
        ' row read is kept.
        Dim MySortedList As New SortedList

        ' Both queries skip rows whose inactive column is 'Y'. Through isnull, a null inactive
        ' counts as active.
        If IsOverall Then
            cmd = New SqlClient.SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and c1='Y' and isnull(inactive,'')<>'Y' order by descr", myconnection)
        Else
            cmd = New SqlClient.SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and isnull(inactive,'')<>'Y' order by descr", myconnection)
        End If
        myconnection.Open()
        Try
        ' CommandBehavior.CloseConnection ties the connection to the reader, so closing the reader
        ' also closes the connection.
        mydatareader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        If mydatareader.HasRows Then

            Do While mydatareader.Read()

                ' n1 works like a set of role bits: 1 is IsRecruiter, 2 is IsHM, 4 is IsEval, and
                ' the sums 3, 5, 6 and 7 admit a row through any of their parts. Each number is
                ' matched both bare and with ".00". Any other value, such as "8", leaves the row
                ' out. For example, a row with n1 of 5, IsRecruiter "N" and IsEval "Y" fails the
                ' first test but is added by the second.
                Select Case TU(FN(mydatareader, "n1"))
                    Case "1"
                        If TU(IsRecruiter) = "Y" Then
                            ' Contains guards Add because SortedList.Add throws on a duplicate
                            ' key. This also matters within one row, where a second matching role
                            ' would otherwise add the same description again.
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "1.00"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    ' IsHM alone decides rows with n1 of 2.
                    Case "2"
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "2.00"
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    ' Either IsRecruiter or IsHM admits the row. When both are "Y", the second
                    ' Contains test skips the repeat.
                    Case "3"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "3.00"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    ' Only IsEval admits rows with n1 of 4.
                    Case "4"
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "4.00"
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    ' IsRecruiter or IsEval admits the row.
                    Case "5"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "5.00"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    ' IsHM or IsEval admits the row.
                    Case "6"
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "6.00"
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    ' Any of the three flags admits the row. With all three "Y" it is still added
                    ' once.
                    Case "7"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                    Case "7.00"
                        If TU(IsRecruiter) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsHM) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                        If TU(IsEval) = "Y" Then
                            If Not MySortedList.Contains(FN(mydatareader, "descr")) Then
                                MySortedList.Add(FN(mydatareader, "descr"),
                                                 Trim(FN(mydatareader, "code")))
                            End If
                        End If
                End Select

            Loop
        End If
        ' Through CloseConnection, this also closes the connection before the list is filled.
        mydatareader.Close()
        Finally
            ' Runs even when reading throws, so the connection is released before the exception
            ' leaves the method.
            myconnection.Close()
        End Try
        ' When no row matched, the list holds only the blank entry.
        If MySortedList.Keys.Count > 0 Then

            For Each thisitem As DictionaryEntry In MySortedList

                ' The stored code is passed through TU and the description is trimmed here. Keys
                ' were stored untrimmed, so trimming happens only after the SortedList has ordered
                ' them.
                AddItemtoList(Whichlist, TU(CType(thisitem.Value, String)), Trim(CType(thisitem.Key, String)))

            Next

        End If
        ' Leaves no entry selected, including the blank one, so the caller starts from an empty
        ' selection.
        Whichlist.ClearSelection()
    End Sub


#End Region

End Class
