' Fills ASP.NET DropDownList controls from the codetables table, chosen by a wtable value and in
' some routines also by the c1 column. For the RF table, agency names from the agencies table are
' added as well. Most routines add a blank item first, read rows with a SqlDataReader, add items
' through AddItemtoCombo and end by selecting index 0. Routines that take a connection string open
' and close their own connection; those that take a SqlConnection expect it open and leave it
' open. RF lists merge codes and agencies in a SortedList, which drops duplicate keys and reorders
' items by key rather than by the SQL order.
Imports System
Imports System.Web.UI.WebControls
Imports System.Collections

Imports VSWebDAL.CommonDB
Imports VSWebBL.CommonBL
Imports System.Data.SqlClient
Imports TSHAK.Components
Imports Telerik.Web.UI

Partial Public Class AllCRFunctions
    'populate a dropdown givin the DropDownList control, CodeTables-WhichTable, and con string
    Public Shared Sub PopCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByVal ConString As String)
        ' The blank first item has an empty value and text, and SelectedIndex = 0 at the end
        ' selects it, so the list starts with nothing chosen. This overload opens and closes its
        ' own connection from ConString.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd, cmd1 As SqlCommand
        Dim con As SqlConnection
        Dim dr, dr1 As SqlDataReader
        ' For the RF table the codes are merged with agency names. Keys pass through TU and a key
        ' already present is skipped, so a code read first wins over an agency giving the same
        ' key. Example: code "X" with descr "Alpha", then an agency whose TU key is also "X",
        ' yields one item with text "Alpha".
        If TU(WhichTable) = "RF" Then
            Dim sl As New SortedList
            con = New SqlConnection(ConString)
            cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", con)
            cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            con.Open()
            ' This is a plain reader, because the connection must stay open for the agencies query
            ' that follows.
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()
                    If Not sl.Contains(TU(FN(dr, "code"))) Then
                        sl.Add(TU(FN(dr, "code")), FN(dr, "descr"))
                    End If
                End While
            End If
            ' The first reader must be closed before the next ExecuteReader on the same
            ' connection, which by default allows only one open reader.
            dr.Close()
            cmd1 = New SqlCommand("select agencyname from agencies order by agencyname", con)
            ' CloseConnection ties con to this reader, so dr1.Close below also closes the
            ' connection; that is its only close in this branch.
            dr1 = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
            If dr1.HasRows Then
                While dr1.Read()
                    If Not sl.Contains(TU(FN(dr1, "agencyname"))) Then
                        sl.Add(TU(FN(dr1, "agencyname")), FN(dr1, "agencyname"))
                    End If

                End While
            End If
            dr1.Close()

            ' SortedList enumerates by key, so the items appear ordered by the TU code or agency
            ' key, not by descr as the query asked.
            If sl.Count > 0 Then
                Dim kvp As DictionaryEntry
                Dim enu As IDictionaryEnumerator
                enu = sl.GetEnumerator()
                While (enu.MoveNext())
                    kvp = enu.Current

                    AddItemtoCombo(WhichCombo, CStr(kvp.Key), CStr(kvp.Value))
                End While
            End If

        Else
            Dim con1 As New SqlConnection(ConString)
            Dim cmd2 As SqlCommand
            Dim dr2 As SqlDataReader
            cmd2 = New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", con1)
            cmd2.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            con1.Open()
            ' The connection closes with dr2.Close below. Rows are added in the descr order the
            ' query returns.
            dr2 = cmd2.ExecuteReader(CommandBehavior.CloseConnection)
            If dr2.HasRows Then
                Do While dr2.Read()
                    AddItemtoCombo(WhichCombo, TU(FN(dr2, "code")), FN(dr2, "descr"))
                Loop
            End If
            dr2.Close()
        End If

        WhichCombo.SelectedIndex = 0
    End Sub
    ' Sub popCombo : populates a dropdown list with specific Codetable codes/descriptions
    Public Shared Sub PopCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByRef con As SqlConnection)
        ' This gives the same results as the ConString overload, but con belongs to the caller: it
        ' must already be open, since nothing here opens it, and it is still open on return.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd, cmd1 As SqlCommand
        Dim dr, dr1 As SqlDataReader
        If TU(WhichTable) = "RF" Then
            Dim sl As New SortedList
            ' Rows with inactive 'Y' are filtered out, so the leading isnull(inactive,'N') key
            ' only groups the remaining rows by their inactive value before sorting by descr.
            cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by isnull(inactive,'N'),descr", con)
            cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()
                    If Not sl.Contains(TU(FN(dr, "code"))) Then
                        sl.Add(TU(FN(dr, "code")), FN(dr, "descr"))
                    End If
                End While
            End If
            ' The reader must be closed before con is reused for the agencies query.
            dr.Close()
            cmd1 = New SqlCommand("select agencyname from agencies order by agencyname", con)
            dr1 = cmd1.ExecuteReader()
            If dr1.HasRows Then
                While dr1.Read()
                    If Not sl.Contains(TU(FN(dr1, "agencyname"))) Then
                        sl.Add(TU(FN(dr1, "agencyname")), FN(dr1, "agencyname"))
                    End If

                End While
            End If
            dr1.Close()

            If sl.Count > 0 Then
                Dim kvp As DictionaryEntry
                Dim enu As IDictionaryEnumerator
                enu = sl.GetEnumerator()
                While (enu.MoveNext())
                    kvp = enu.Current

                    AddItemtoCombo(WhichCombo, CStr(kvp.Key), CStr(kvp.Value))
                End While
            End If

        Else
            Dim cmd2 As SqlCommand
            Dim dr2 As SqlDataReader
            cmd2 = New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by isnull(inactive,'N'),descr", con)
            cmd2.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            dr2 = cmd2.ExecuteReader()
            If dr2.HasRows Then
                Do While dr2.Read()
                    AddItemtoCombo(WhichCombo, TU(FN(dr2, "code")), FN(dr2, "descr"))
                Loop
            End If
            dr2.Close()
        End If

        WhichCombo.SelectedIndex = 0
    End Sub
    'Sub PopComboWithInactive: populates a dropdown list with specific Codetable codes/descriptions
    ' presents Active codes sorted first, Inactive last
    'typically used when editing, replacing ("") value in Load with ("----- Inactive -----") to help user identify which choice is not active
    Public Shared Sub PopComboWithInactive(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByRef con As SqlConnection)
        ' Unlike PopCombo there is no inactive filter: every row for WhichTable is read, and con
        ' must already be open.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd, cmd1 As SqlCommand
        Dim dr, dr1 As SqlDataReader
        ' In the RF branch inactive codes are included but not marked, and the SortedList reorders
        ' everything by key, so no separator appears there.
        If TU(WhichTable) = "RF" Then
            Dim sl As New SortedList
            cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable order by isnull(inactive,'N'),descr", con)
            cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()
                    If Not sl.Contains(TU(FN(dr, "code"))) Then
                        sl.Add(TU(FN(dr, "code")), FN(dr, "descr"))
                    End If
                End While
            End If
            dr.Close()
            cmd1 = New SqlCommand("select agencyname from agencies order by agencyname", con)
            dr1 = cmd1.ExecuteReader()
            If dr1.HasRows Then
                While dr1.Read()
                    If Not sl.Contains(TU(FN(dr1, "agencyname"))) Then
                        sl.Add(TU(FN(dr1, "agencyname")), FN(dr1, "agencyname"))
                    End If

                End While
            End If
            dr1.Close()

            If sl.Count > 0 Then
                Dim kvp As DictionaryEntry
                Dim enu As IDictionaryEnumerator
                enu = sl.GetEnumerator()
                While (enu.MoveNext())
                    kvp = enu.Current

                    AddItemtoCombo(WhichCombo, CStr(kvp.Key), CStr(kvp.Value))
                End While
            End If

        Else
            Dim iFirstInactive As Integer
            ' isnull(inactive,'N') sorts rows whose inactive is null or 'N' before the 'Y' rows,
            ' so active codes come first and inactive ones last, each group ordered by descr.
            cmd = New SqlCommand("select code,descr,inactive from codetables where wtable=@wtable order by isnull(inactive,'N'),descr", con)
            cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                ' iFirstInactive counts the inactive rows seen; only its zero value is tested, so
                ' the separator is added once.
                iFirstInactive = 0
                While dr.Read()
                    ' Example: rows A (N), B (null), C (Y), D (Y) give blank, A, B, separator, C,
                    ' D. The separator has an empty value like the blank item, so choosing it
                    ' yields "".
                    If TU(FN(dr, "inactive")) = "Y" Then
                        If iFirstInactive = 0 Then
                            AddItemtoCombo(WhichCombo, "", "----------- Inactive -----------")
                        End If
                        iFirstInactive = iFirstInactive + 1
                    End If
                    AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "descr"))

                End While
            End If
            dr.Close()
        End If

        WhichCombo.SelectedIndex = 0
    End Sub
    'populate a dropdown givin the DropDownList control, CodeTables-WhichTable, and con string
    Public Shared Sub PopCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByVal ConString As String, ByVal WhichSort As String, ByVal ShowWhat As String, ByVal ShowBlank As Boolean)
        ' With ShowBlank False no blank item is added, so index 0 below selects the first code
        ' instead.
        If ShowBlank Then
            AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        End If
        Dim cmd As SqlCommand
        Dim con As New SqlConnection(ConString)
        Dim dr As SqlDataReader

        ' WhichSort "CODE" after TU sorts by code; any other value, blank included, sorts by
        ' descr.
        If TU(WhichSort) = "CODE" Then
            cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by code", con)
        Else
            cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", con)
        End If
        cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))

        con.Open()
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        If dr.HasRows Then
            Do While dr.Read()

                ' ShowWhat picks the text. CODE shows the code, DESCR the descr, and BOTH shows
                ' "code: descr" (code AB with descr Alpha gives "AB: Alpha"). Any other value
                ' falls back to descr. In all four branches the value is TU of the code.
                If TU(ShowWhat) = "CODE" Then
                    AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "code"))
                Else
                    If TU(ShowWhat) = "DESCR" Then
                        AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "descr"))
                    Else
                        If TU(ShowWhat) = "BOTH" Then
                            AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "code") & ": " & FN(dr, "descr"))
                        Else
                            AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "descr"))
                        End If

                    End If
                End If

            Loop
        End If
        dr.Close()
        WhichCombo.SelectedIndex = 0
    End Sub
    'Sub PopReferralCombo : populates a dropdown list with specific Codetable codes/descriptions
    ' of the REFERRAL FROM Codetables.
    Public Shared Sub PopReferralCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichCat As String, ByRef con As SqlConnection)
        ' Referral lists always read wtable 'RF', and they merge in agencies only when no category
        ' is given.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd, cmd1 As SqlCommand
        Dim dr, dr1 As SqlDataReader

        Dim sl As New SortedList

        ' A blank or whitespace WhichCat reads all active RF codes. Otherwise only codes whose c1,
        ' trimmed and uppercased in SQL, equals TU(FQ(WhichCat)) are read; that value is placed
        ' directly in the SQL text.
        If Len(Trim(WhichCat)) > 0 Then
            cmd = New SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' and rtrim(upper(c1))='" & TU(FQ(WhichCat)) & "' order by descr", con)
        Else
            cmd = New SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' order by descr", con)
        End If

        ' con must already be open, because this routine neither opens nor closes it.
        dr = cmd.ExecuteReader()
        If dr.HasRows Then
            While dr.Read()
                If Not sl.Contains(TU(FN(dr, "code"))) Then
                    sl.Add(TU(FN(dr, "code")), FN(dr, "descr"))
                End If
            End While
        End If
        dr.Close()
        If Len(Trim(WhichCat)) > 0 Then 'keep it simple, call an outside dep like law/fire/ems
            'still have to close the incomming con because dr.close only closes dr, not con also.
        Else
            cmd1 = New SqlCommand("select agencyname from agencies order by agencyname", con)
            dr1 = cmd1.ExecuteReader()
            If dr1.HasRows Then
                While dr1.Read()
                    If Not sl.Contains(TU(FN(dr1, "agencyname"))) Then
                        sl.Add(TU(FN(dr1, "agencyname")), FN(dr1, "agencyname"))
                    End If

                End While
            End If
            dr1.Close()
        End If
        ' Items come out in SortedList key order, so the descr ordering of the query is not kept.
        If sl.Count > 0 Then
            Dim kvp As DictionaryEntry
            Dim enu As IDictionaryEnumerator
            enu = sl.GetEnumerator()
            While (enu.MoveNext())
                kvp = enu.Current

                AddItemtoCombo(WhichCombo, CStr(kvp.Key), CStr(kvp.Value))
            End While
        End If
        WhichCombo.SelectedIndex = 0
    End Sub
    Public Shared Sub PopReferralCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichCat As String, ByRef con As SqlConnection, ByVal ChosenOne As String)
        ' This matches the other PopReferralCombo, plus the ChosenOne step at the end.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd, cmd1 As SqlCommand
        Dim dr, dr1 As SqlDataReader
        Dim sl As New SortedList
        If Len(Trim(WhichCat)) > 0 Then
            cmd = New SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' and rtrim(upper(c1))='" & TU(FQ(WhichCat)) & "' order by descr", con)
        Else
            cmd = New SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' order by descr", con)
        End If

        dr = cmd.ExecuteReader()
        If dr.HasRows Then
            While dr.Read()
                If Not sl.Contains(TU(FN(dr, "code"))) Then
                    sl.Add(TU(FN(dr, "code")), FN(dr, "descr"))
                End If
            End While
        End If
        dr.Close()
        If Len(Trim(WhichCat)) > 0 Then 'keep it simple, call an outside dep like law/fire/ems
            'still have to close the incomming con because dr.close only closes dr, not con also.
        Else
            cmd1 = New SqlCommand("select agencyname from agencies order by agencyname", con)
            dr1 = cmd1.ExecuteReader()
            If dr1.HasRows Then
                While dr1.Read()
                    If Not sl.Contains(TU(FN(dr1, "agencyname"))) Then
                        sl.Add(TU(FN(dr1, "agencyname")), FN(dr1, "agencyname"))
                    End If

                End While
            End If
            dr1.Close()
        End If
        If sl.Count > 0 Then
            Dim kvp As DictionaryEntry
            Dim enu As IDictionaryEnumerator
            enu = sl.GetEnumerator()
            While (enu.MoveNext())
                kvp = enu.Current

                AddItemtoCombo(WhichCombo, CStr(kvp.Key), CStr(kvp.Value))
            End While
        End If
        ' When a non-blank ChosenOne is not among the listed codes or agencies, for example
        ' because it is inactive or outside WhichCat, it is appended after a separator and
        ' labelled by FD. A value already stored on a record can then still appear in the list.
        If Not sl.Contains(TU(ChosenOne)) AndAlso Len(Trim(ChosenOne)) > 0 Then
            AddItemtoCombo(WhichCombo, "", "----------- Inactive -----------")
            ' ChosenOne is added as given, although the membership test used TU(ChosenOne). Its
            ' text comes from FD with table "RF" on the same open con.
            AddItemtoCombo(WhichCombo, ChosenOne, FD(ChosenOne, "RF", con))
        End If

        ' Index 0 is still the blank item, so ChosenOne is listed but not selected here.
        WhichCombo.SelectedIndex = 0
    End Sub
    'PopOrgCombo: populates a dropdown list with specific org Codetable codes/descriptions
    'Where: dropdown control's name, WhichTable: the org table, Dep: codetables c1, Sort: code or descr
    Public Shared Sub PopOrgCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByVal Dep As String, ByVal ConString As String)
        ' The routine lists active codes of WhichTable whose c1, trimmed and uppercased in SQL,
        ' equals TU(Dep). If supplies "" when TU(Dep) is Nothing.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd As SqlCommand
        Dim con As New SqlConnection(ConString)
        Dim dr As SqlDataReader
        cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable and rtrim(upper(c1))=@dep and isnull(inactive,'')<>'Y' order by descr", con)
        cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        cmd.Parameters.AddWithValue("@dep", If(TU(Dep), ""))
        con.Open()
        ' The routine opens its own connection, and CloseConnection closes it when dr.Close runs.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        If dr.HasRows Then
            Do While dr.Read()

                AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "descr"))
            Loop
        End If
        dr.Close()
        ' Any exception from setting the selection is caught and discarded, so the routine returns
        ' normally either way.
        Try
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception
        End Try

    End Sub
    Public Shared Sub PopOrgCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByVal Dep As String, ByRef con As SqlConnection)
        ' Here con belongs to the caller; it must already be open and is left open.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader
        ' With inactive rows filtered out, isnull(inactive,'N') only groups the remaining rows
        ' before sorting by descr.
        cmd = New SqlCommand("select code,descr from codetables where wtable=@wtable and rtrim(upper(c1))=@dep and isnull(inactive,'')<>'Y' order by isnull(inactive,'N'),descr", con)
        cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        cmd.Parameters.AddWithValue("@dep", If(TU(Dep), ""))
        dr = cmd.ExecuteReader()
        If dr.HasRows Then
            Do While dr.Read()

                AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "descr"))
            Loop
        End If
        dr.Close()
        Try
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception
        End Try

    End Sub
    Public Shared Sub PopOrgComboWithInactive(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByVal Dep As String, ByRef con As SqlConnection)
        ' Inactive rows for WhichTable and the department are included, marked off by the same
        ' separator logic as PopComboWithInactive.
        AddItemtoCombo(WhichCombo, "", "") 'add a blank item
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader
        Dim iFirstInactive As Integer
        cmd = New SqlCommand("select code,descr,inactive from codetables where wtable=@wtable and rtrim(upper(c1))=@dep order by isnull(inactive,'N'),descr", con)
        cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        cmd.Parameters.AddWithValue("@dep", If(TU(Dep), ""))
        dr = cmd.ExecuteReader()
        If dr.HasRows Then
            iFirstInactive = 0
            Do While dr.Read()
                ' Rows with inactive 'Y' sort after those with null or 'N', so the single
                ' separator falls between the two groups.
                If TU(FN(dr, "inactive")) = "Y" Then
                    If iFirstInactive = 0 Then
                        AddItemtoCombo(WhichCombo, "", "----------- Inactive -----------")
                    End If
                    iFirstInactive = iFirstInactive + 1
                End If
                AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), FN(dr, "descr"))
            Loop
        End If
        dr.Close()
        Try
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception
        End Try

    End Sub
End Class
