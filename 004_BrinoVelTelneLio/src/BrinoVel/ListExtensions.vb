' Fills ASP.NET ListBox and DropDownList controls, and Telerik RadComboBox controls, with
' value/text items. The items come either from fixed lists of codes and page names or from rows
' read from the codetables, agencies, login, requisition, setup and setupsystem tables. Database
' rows reach the control through the AddItem overloads or an equivalent inline item, usually after
' a blank first entry. Several routines first collect rows in a SortedList, so the final order
' follows that list's keys rather than the SQL order. Overloads taking a connection string open
' and close their own SqlConnection; overloads taking a SqlConnection expect it already open and
' leave it open.
Option Strict On

Imports BrinoVel.TelneLio
Imports System.Web.UI.WebControls

Namespace Global.BrinoVel
''' <summary>
''' These are plain module procedures with no Extension attribute, so callers write AddItem(list,
''' value, text) rather than list.AddItem(value, text). No Pop routine clears the control's Items
''' before appending. Calling one twice on the same control therefore lists every entry twice, and a
''' caller repopulating a control must empty it first.
''' </summary>
Public Module ListExtensions

#Region "Combo / ListBox Related Content / Extensions"
    ''' <summary>
    ''' Builds a ListItem with separate Value and Text and appends it after whatever the ListBox
    ''' already holds. There is no duplicate check, so the same value may appear more than once, and
    ''' the control keeps the order of the calls.
    ''' </summary>
    Public Sub AddItem(WhichList As ListBox, ItemValue As String, ItemText As String)

        'Description:    Add items to a list box

        Dim NewItem As New ListItem
        With NewItem
            .Value = ItemValue
            .Text = ItemText
        End With
        WhichList.Items.Add(NewItem)

    End Sub
    ''' <summary>
    ''' Same behaviour as the ListBox overload. Overload resolution uses the control's declared
    ''' type, so passing a DropDownList selects this one. The blank row, separator rows and data
    ''' rows all go through here, so the call order is exactly the order the user sees.
    ''' </summary>
    Public Sub AddItem(WhichCombo As DropDownList, ItemValue As String, ItemText As String)

        'Description:    Add items to a combo

        Dim NewItem As New ListItem
        With NewItem
            .Value = ItemValue
            .Text = ItemText
        End With
        WhichCombo.Items.Add(NewItem)

    End Sub
    ''' <summary>
    ''' The Telerik combo's Items collection takes its own RadComboBoxItem type rather than
    ''' ListItem, so this overload builds that item type. Otherwise it follows the same value/text
    ''' pattern and appends at the end.
    ''' </summary>
    Public Sub AddItem(WhichCombo As Telerik.Web.UI.RadComboBox, ItemValue As String, ItemText As String)

        'Description:    Add items to a combo

        Dim NewItem As New Telerik.Web.UI.RadComboBoxItem
        With NewItem
            .Value = ItemValue
            .Text = ItemText
        End With
        WhichCombo.Items.Add(NewItem)

    End Sub
    ''' <summary>
    ''' Opens a connection from ConString and closes it again, and never lists rows whose inactive
    ''' column is 'Y'. For the referral table "RF" it merges active code rows with every agency name
    ''' into one key-sorted list. For any other table it appends active rows in descr order. In both
    ''' cases a blank item comes first and is the one left selected.
    ''' </summary>
    Public Sub PopCombo(WhichCombo As DropDownList, WhichTable As String, ConString As String)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Code Value Table Item and conn string must be passed in.)

        AddItem(WhichCombo, "", "")
        ' The table code is compared after TU, while the @wtable parameter below receives
        ' WhichTable as passed. Only a TU result of exactly "RF" takes the merging branch;
        ' everything else takes the plain branch further down.
        If TelneLio.AllCRFunctions.TU(WhichTable) = "RF" Then
            ' MyHash maps a key (TU of a code or of an agency name) to the display text.
            ' Enumerating a SortedList yields entries in ascending key order under the default
            ' culture-aware comparer, so the descr ordering in the SQL does not decide the final
            ' order. SortedList.Add throws on a duplicate key, which is why every Add below is
            ' guarded by Contains.
            Dim MyHash As New SortedList
            Dim sqlConn As New SqlClient.SqlConnection(ConString)
            ' isnull(inactive,'')<>'Y' keeps rows whose inactive column is null, blank or any
            ' value other than 'Y'. The table code travels as the @wtable parameter instead of
            ' being pasted into the text.
            Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", sqlConn)
            ' If(WhichTable, "") substitutes an empty string when WhichTable is Nothing, so the
            ' parameter always carries a value. In that case the query can only match rows whose
            ' wtable is empty.
            sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            ' ExecuteReader needs an open connection. This overload owns the connection, so it
            ' opens it here and closes it after both readers are done.
            sqlConn.Open()
            Dim reader As SqlClient.SqlDataReader
            reader = sqlComm.ExecuteReader()
            If reader.HasRows = True Then
                Do While reader.Read() = True
                    ' When two rows give the same TU(code) key, the row read first is kept and
                    ' later ones are dropped. Because rows arrive in descr order, the survivor is
                    ' the one with the alphabetically earlier description.
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                    End If
                Loop
            End If
            ' The reader must be closed before the agencies command runs. A SqlConnection without
            ' multiple active result sets allows only one open reader at a time, so the second
            ' ExecuteReader would fail otherwise.
            reader.Close()
            ' Agency names are merged after the codes, so an agency whose TU(agencyname) equals an
            ' existing code key is skipped and the code keeps that slot. Each agency name serves
            ' as its own text, with TU of it as the value.
            Dim sqlCommA As New SqlClient.SqlCommand("select agencyname from agencies order by agencyname", sqlConn)
            Dim readerA As SqlClient.SqlDataReader
            readerA = sqlCommA.ExecuteReader()
            If readerA.HasRows = True Then
                Do While readerA.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname")), TelneLio.AllCRFunctions.FN(readerA, "agencyname"))
                    End If
                Loop
            End If
            readerA.Close()
            ' The connection is released before the control is filled; from here on only the
            ' in-memory MyHash is used.
            sqlConn.Close()
            ' Each DictionaryEntry yields its key as the item value and its stored text as the
            ' item text, in key order. For example, entries "B2"→"Alpha" and "A7"→"Zulu" are
            ' listed as A7/Zulu and then B2/Alpha, ordered by value rather than by the visible
            ' text.
            If MyHash.Count > 0 Then
                For Each DE As DictionaryEntry In MyHash
                    AddItem(WhichCombo, CStr(DE.Key), CStr(DE.Value))
                Next
            End If
        Else
            ' Non-RF tables bypass the SortedList. Rows are appended straight from the reader, so
            ' the list keeps the SQL descr order and duplicate codes are not filtered out.
            Dim sqlConn As New SqlClient.SqlConnection(ConString)
            Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", sqlConn)
            sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            sqlConn.Open()
            Dim reader As SqlClient.SqlDataReader
            reader = sqlComm.ExecuteReader()
            If reader.HasRows = True Then
                Do While reader.Read() = True
                    ' The value is TU applied to the code, and the text is the description as
                    ' read.
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                Loop
            End If
            reader.Close()
            sqlConn.Close()
        End If
        ' Index 0 is the blank entry added at the start, so the control opens with no real choice
        ' selected.
        WhichCombo.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Gives the same lists as the connection-string overload, but uses the caller's connection.
    ''' The connection is never opened or closed here, so it must already be open on entry and stays
    ''' open afterwards. con is passed ByRef but is never reassigned. The only difference in the
    ''' queries is the extra isnull(inactive,'N') sort key.
    ''' </summary>
    Public Sub PopCombo(WhichCombo As DropDownList, WhichTable As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Code Value Table Item and SQL Connection must be passed in.)

        AddItem(WhichCombo, "", "")
        If TelneLio.AllCRFunctions.TU(WhichTable) = "RF" Then
            Dim MyHash As New SortedList
            ' Sorting first on isnull(inactive,'N') puts rows with a blank inactive value ahead of
            ' rows where it is null, which is treated as 'N', and only then sorts by descr. In the
            ' RF branch this only affects which duplicate key survives, because MyHash reorders
            ' everything by key.
            Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by isnull(inactive,'N'),descr", con)
            sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            Dim reader As SqlClient.SqlDataReader
            reader = sqlComm.ExecuteReader()
            If reader.HasRows = True Then
                Do While reader.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                    End If
                Loop
            End If
            ' Closed before the agencies command, which shares the caller's connection and could
            ' not open a second reader while this one is still open.
            reader.Close()
            Dim sqlCommA As New SqlClient.SqlCommand("select agencyname from agencies order by agencyname", con)
            Dim readerA As SqlClient.SqlDataReader
            readerA = sqlCommA.ExecuteReader()
            If readerA.HasRows = True Then
                Do While readerA.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname")), TelneLio.AllCRFunctions.FN(readerA, "agencyname"))
                    End If
                Loop
            End If
            readerA.Close()
            ' Same fill step as the other overload: key becomes the value, stored text becomes the
            ' text, in ascending key order.
            If MyHash.Count > 0 Then
                For Each DE As DictionaryEntry In MyHash
                    AddItem(WhichCombo, CStr(DE.Key), CStr(DE.Value))
                Next
            End If
        Else
            ' With the extra sort key, the non-RF list can come out in a different order from the
            ' connection-string overload when some active rows have a blank inactive value and
            ' others a null one.
            Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by isnull(inactive,'N'),descr", con)
            sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            Dim reader As SqlClient.SqlDataReader
            reader = sqlComm.ExecuteReader()
            If reader.HasRows = True Then
                Do While reader.Read() = True
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                Loop
            End If
            reader.Close()
        End If
        ' Selects the blank first entry.
        WhichCombo.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Like the shared-connection PopCombo but keeps inactive codes. For non-RF tables, active rows
    ''' are listed first, then one separator entry, then the inactive rows. For "RF", inactive codes
    ''' are merged into the key-sorted list with the agencies and get no separator.
    ''' </summary>
    Public Sub PopComboWithInactive(WhichCombo As DropDownList, WhichTable As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Code Value Table Item and SQL Connection must be passed in.)

        AddItem(WhichCombo, "", "")
        If TelneLio.AllCRFunctions.TU(WhichTable) = "RF" Then
            Dim MyHash As New SortedList
            ' No inactive filter here. Inactive referral codes compete for MyHash keys like any
            ' other row, and the sort on isnull(inactive,'N') makes an active duplicate (null,
            ' blank or 'N') win over an inactive one with the same key.
            Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable order by isnull(inactive,'N'),descr", con)
            sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            Dim reader As SqlClient.SqlDataReader
            reader = sqlComm.ExecuteReader()
            If reader.HasRows = True Then
                Do While reader.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                    End If
                Loop
            End If
            reader.Close()
            Dim sqlCommA As New SqlClient.SqlCommand("select agencyname from agencies order by agencyname", con)
            Dim readerA As SqlClient.SqlDataReader
            readerA = sqlCommA.ExecuteReader()
            If readerA.HasRows = True Then
                Do While readerA.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname")), TelneLio.AllCRFunctions.FN(readerA, "agencyname"))
                    End If
                Loop
            End If
            readerA.Close()
            ' In the RF branch the SortedList reorders entries by key. Inactive referral codes
            ' therefore appear interleaved with active codes and agencies rather than grouped at
            ' the end.
            If MyHash.Count > 0 Then
                For Each DE As DictionaryEntry In MyHash
                    AddItem(WhichCombo, CStr(DE.Key), CStr(DE.Value))
                Next
            End If
        Else
            ' The inactive column is selected so each row can be tested below. Sorting on
            ' isnull(inactive,'N') puts 'Y' rows after rows whose value is null, blank or 'N', so
            ' the inactive rows arrive together. The single-separator logic below depends on that
            ' grouping.
            Dim sqlComm As New SqlClient.SqlCommand("select code,descr,inactive from codetables where wtable=@wtable order by isnull(inactive,'N'),descr", con)
            sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
            Dim reader As SqlClient.SqlDataReader
            reader = sqlComm.ExecuteReader()
            If reader.HasRows = True Then
                ' w1 counts the inactive rows seen; only its zero test matters, so the separator
                ' is inserted at most once, just before the first inactive row. Example: rows A
                ' (null), B (null), C ('Y'), D ('Y') give blank, A, B, separator, C, D. With no
                ' inactive rows there is no separator.
                Dim w1 As Integer = 0
                Do While reader.Read() = True
                    If TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "inactive")) = "Y" Then
                        If w1 = 0 Then
                            ' The separator's value is empty, the same as the leading blank entry.
                            ' Code reading SelectedValue gets "" for either one.
                            AddItem(WhichCombo, "", "----------- Inactive -----------")
                        End If
                        w1 += 1
                    End If
                    ' Every row, active or inactive, is still appended after the separator check,
                    ' so inactive codes remain in the list as ordinary selectable items.
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                Loop
            End If
            reader.Close()
        End If
        ' Selects the blank first entry, not the first data row.
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Opens and closes its own connection and lists only active rows of WhichTable. The caller
    ''' chooses the sort column, what each entry shows, and whether a blank entry comes first. There
    ''' is no RF special case here.
    ''' </summary>
    Public Sub PopCombo(WhichCombo As DropDownList, WhichTable As String, ConString As String, WhichSort As String, ShowWhat As String, ShowBlank As Boolean)

        'Call SQL and find values to place into a combo
        ' (Code Value Table Item and conn string must be passed in.)

        If ShowBlank = True Then
            AddItem(WhichCombo, "", "")
        End If
        Dim sqlConn As New SqlClient.SqlConnection(ConString)
        Dim sqlComm As SqlClient.SqlCommand
        ' WhichSort is compared after TU. A result of "CODE" orders by code; any other value,
        ' including an empty one, orders by descr.
        If TelneLio.AllCRFunctions.TU(WhichSort) = "CODE" Then
            sqlComm = New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by code", sqlConn)
        Else
            sqlComm = New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", sqlConn)
        End If
        sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        sqlConn.Open()
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                ' ShowWhat picks the text: "CODE" shows the code, "DESCR" the description, and
                ' "BOTH" the code and description joined by ": ". Any other value behaves like
                ' "DESCR". The value is TU(code) in every case. Example: code "14", descr "Sales"
                ' and ShowWhat "BOTH" give the text "14: Sales".
                If TelneLio.AllCRFunctions.TU(ShowWhat) = "CODE" Then
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "code"))
                ElseIf TelneLio.AllCRFunctions.TU(ShowWhat) = "DESCR" Then
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                ElseIf TelneLio.AllCRFunctions.TU(ShowWhat) = "BOTH" Then
                    ' In the combined text the code appears as read from the row, without TU, even
                    ' though the value uses TU(code).
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "code") & ": " & TelneLio.AllCRFunctions.FN(reader, "descr"))
                Else
                    AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                End If
            Loop
        End If
        reader.Close()
        ' The reader is closed before the connection that owns it.
        sqlConn.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Lists referral sources (table "RF") on the caller's open connection. A nonblank WhichCat
    ''' keeps only codes whose c1 category matches, and agencies are left out. A blank or Nothing
    ''' WhichCat keeps all active referral codes and merges in every agency name. Everything is
    ''' sorted by key, with a blank entry first and selected.
    ''' </summary>
    Public Sub PopReferralCombo(WhichCombo As DropDownList, WhichCat As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (SQL Connection must be passed in.)

        AddItem(WhichCombo, "", "")
        ' Same key scheme as PopCombo's RF branch: TU(code) or TU(agencyname) maps to the display
        ' text, and a key is added only if not already present.
        Dim MyHash As New SortedList
        Dim sqlComm As SqlClient.SqlCommand
        ' The VB Len and Trim functions treat Nothing as an empty string, so a Nothing, empty or
        ' all-space category counts as no filter, and no exception is raised.
        If Len(Trim(WhichCat)) > 0 Then
            ' The category goes into the SQL text through FQ and TU. It is compared with c1 after
            ' SQL trims c1 on the right and upper-cases it.
            sqlComm = New SqlClient.SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' and rtrim(upper(c1))='" & TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FQ(WhichCat)) & "' order by descr", con)
        Else
            sqlComm = New SqlClient.SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' order by descr", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                ' The first row read keeps a duplicated key. Rows come in descr order, so the
                ' earlier description wins.
                If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))) = False Then
                    MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                End If
            Loop
        End If
        reader.Close()
        If Len(Trim(WhichCat)) > 0 Then
            'No agencies in this case
        Else
            ' Agencies are merged only when no category is given. The same nonblank test as above
            ' decides both the query and this merge, so the two stay consistent.
            Dim sqlCommA As New SqlClient.SqlCommand("select agencyname from agencies order by agencyname", con)
            Dim readerA As SqlClient.SqlDataReader
            readerA = sqlCommA.ExecuteReader()
            If readerA.HasRows = True Then
                Do While readerA.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname")), TelneLio.AllCRFunctions.FN(readerA, "agencyname"))
                    End If
                Loop
            End If
            readerA.Close()
        End If
        ' Code keys and agency keys interleave alphabetically. For example, a code keyed "WEB" and
        ' an agency keyed "NORTH" come out NORTH first, whatever their descriptions say.
        If MyHash.Count > 0 Then
            For Each DE As DictionaryEntry In MyHash
                AddItem(WhichCombo, CStr(DE.Key), CStr(DE.Value))
            Next
        End If
        ' Selects the blank first entry.
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Builds the same list as the three-argument overload. It then makes sure ChosenOne can be
    ''' shown: when ChosenOne is not among the keys, a separator and an extra entry for it are
    ''' appended after the sorted entries, so they always sit at the very end.
    ''' </summary>
    Public Sub PopReferralCombo(WhichCombo As DropDownList, WhichCat As String, ByRef con As SqlClient.SqlConnection, ChosenOne As String)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (SQL Connection must be passed in.)

        AddItem(WhichCombo, "", "")
        Dim MyHash As New SortedList
        Dim sqlComm As SqlClient.SqlCommand
        If Len(Trim(WhichCat)) > 0 Then
            sqlComm = New SqlClient.SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' and rtrim(upper(c1))='" & TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FQ(WhichCat)) & "' order by descr", con)
        Else
            sqlComm = New SqlClient.SqlCommand("select code,descr from codetables where wtable='RF' and isnull(inactive,'')<>'Y' order by descr", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))) = False Then
                    MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
                End If
            Loop
        End If
        reader.Close()
        If Len(Trim(WhichCat)) > 0 Then
            'No agencies in this case
        Else
            Dim sqlCommA As New SqlClient.SqlCommand("select agencyname from agencies order by agencyname", con)
            Dim readerA As SqlClient.SqlDataReader
            readerA = sqlCommA.ExecuteReader()
            If readerA.HasRows = True Then
                Do While readerA.Read() = True
                    If MyHash.Contains(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname"))) = False Then
                        MyHash.Add(TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "agencyname")), TelneLio.AllCRFunctions.FN(readerA, "agencyname"))
                    End If
                Loop
            End If
            readerA.Close()
        End If
        If MyHash.Count > 0 Then
            For Each DE As DictionaryEntry In MyHash
                AddItem(WhichCombo, CStr(DE.Key), CStr(DE.Value))
            Next
        End If
        ' A blank or Nothing ChosenOne, or one already listed as a code or agency, adds nothing.
        If MyHash.Contains(TelneLio.AllCRFunctions.TU(ChosenOne)) = False And Len(Trim(ChosenOne)) > 0 Then
            ' With a category filter MyHash holds only that category's codes. A ChosenOne from
            ' another category, or an agency name, therefore counts as missing and is appended
            ' here. The extra entry keeps ChosenOne unchanged as its value, while the test above
            ' used TU(ChosenOne). Its text comes from FD called with ChosenOne, "RF" and the
            ' connection.
            AddItem(WhichCombo, "", "----------- Inactive -----------")
            AddItem(WhichCombo, ChosenOne, TelneLio.AllCRFunctions.FD(ChosenOne, "RF", con))
        End If
        ' The appended entry is not selected here; index 0 is still the blank row, so the caller
        ' must select ChosenOne itself.
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Lists active codes of WhichTable whose c1 column matches the department value Dep, in descr
    ''' order, with a blank entry first. The method opens and closes its own connection. Unlike
    ''' PopCombo there is no RF branch, and the selection step cannot raise an exception out of the
    ''' method.
    ''' </summary>
    Public Sub PopOrgCombo(WhichCombo As DropDownList, WhichTable As String, Dep As String, ConString As String)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Code Value Table Item, Field and conn string must be passed in.)

        AddItem(WhichCombo, "", "")
        Dim sqlConn As New SqlClient.SqlConnection(ConString)
        ' Both filters are parameters. SQL trims c1 on the right and upper-cases it before the
        ' comparison, so a row matches when c1 in that form equals the @dep value exactly.
        Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable " & _
                                                "and rtrim(upper(c1))=@dep and isnull(inactive,'')<>'Y' " & _
                                                "order by descr", sqlConn)
        sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        ' If(TU(Dep), "") replaces a Nothing result from TU with an empty string, so @dep always
        ' has a value. An empty @dep matches only rows whose trimmed c1 is empty.
        sqlComm.Parameters.AddWithValue("@dep", If(TelneLio.AllCRFunctions.TU(Dep), ""))
        sqlConn.Open()
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
            Loop
        End If
        reader.Close()
        sqlConn.Close()
        ' Any exception from selecting index 0 is swallowed, so the method always returns normally
        ' from this last step. In the normal path the blank entry added first makes index 0 exist.
        Try
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same department filter as the connection-string overload, on the caller's already open
    ''' connection, which is left open. The only query difference is the extra isnull(inactive,'N')
    ''' sort key.
    ''' </summary>
    Public Sub PopOrgCombo(WhichCombo As DropDownList, WhichTable As String, Dep As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Code Value Table Item, Field and SQL Connection must be passed in.)

        AddItem(WhichCombo, "", "")
        ' Rows with a blank inactive value sort ahead of those where it is null (treated as 'N'),
        ' then by descr, so order can differ from the other overload.
        Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable " & _
                                                "and rtrim(upper(c1))=@dep and isnull(inactive,'')<>'Y' " & _
                                                "order by isnull(inactive,'N'),descr", con)
        sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        sqlComm.Parameters.AddWithValue("@dep", If(TelneLio.AllCRFunctions.TU(Dep), ""))
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
            Loop
        End If
        reader.Close()
        Try
            ' The swallowed exception mirrors the other PopOrgCombo overload.
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Department-filtered like PopOrgCombo but keeps inactive codes. Active rows come first, then
    ''' one separator with an empty value, then the inactive rows, all in descr order within each
    ''' group.
    ''' </summary>
    Public Sub PopOrgComboWithInactive(WhichCombo As DropDownList, WhichTable As String, Dep As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Code Value Table Item, Field and SQL Connection must be passed in.)

        AddItem(WhichCombo, "", "")
        ' Inactive rows are no longer filtered out. The isnull(inactive,'N') sort is what gathers
        ' the 'Y' rows at the end, behind null, blank and 'N' rows, and the separator logic below
        ' relies on it.
        Dim sqlComm As New SqlClient.SqlCommand("select code,descr,inactive from codetables where wtable=@wtable " & _
                                                "and rtrim(upper(c1))=@dep " & _
                                                 "order by isnull(inactive,'N'),descr", con)
        sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        sqlComm.Parameters.AddWithValue("@dep", If(TelneLio.AllCRFunctions.TU(Dep), ""))
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            ' w1 is used only to detect the first inactive row. Example: active rows P and Q
            ' followed by inactive R give blank, P, Q, separator, R.
            Dim w1 As Integer = 0
            Do While reader.Read() = True
                If TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "inactive")) = "Y" Then
                    If w1 = 0 Then
                        AddItem(WhichCombo, "", "----------- Inactive -----------")
                    End If
                    w1 += 1
                End If
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.FN(reader, "descr"))
            Loop
        End If
        reader.Close()
        Try
            ' Selection failures are swallowed as in the other PopOrgCombo overloads.
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Lists requisition-list columns: each value is a column code such as "STATUS" or "MISC3",
    ''' each text a caption. Five organisation captions come from the first setup row; supervisor
    ''' and misc captions come from FindSetupField. Entries are sorted by caption, and misc fields
    ''' with no configured caption are hidden.
    ''' </summary>
    Public Sub PopReqListCombo(WhichCombo As DropDownList, ByRef con As SqlClient.SqlConnection)

        'Find values to place into a combo, then sort and populate
        Dim MyO1 As String = "Org Level1"
        Dim MyO2 As String = "Org Level2"
        Dim MyO3 As String = "Org Level3"
        Dim MyO4 As String = "Org Level4"
        Dim MyO5 As String = "Org Level5"
        ' Only the first setup row is read. A blank or whitespace-only org column keeps its
        ' default caption. Example: org2 "Division" and org3 "  " give "Org Level1", "Division",
        ' "Org Level3", "Org Level4", "Org Level5".
        Dim sqlComm As New SqlClient.SqlCommand("select org1,org2,org3,org4,org5 from setup", con)
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            reader.Read()
            If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "org1"))) > 0 Then
                MyO1 = TelneLio.AllCRFunctions.FN(reader, "org1")
            End If
            If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "org2"))) > 0 Then
                MyO2 = TelneLio.AllCRFunctions.FN(reader, "org2")
            End If
            If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "org3"))) > 0 Then
                MyO3 = TelneLio.AllCRFunctions.FN(reader, "org3")
            End If
            If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "org4"))) > 0 Then
                MyO4 = TelneLio.AllCRFunctions.FN(reader, "org4")
            End If
            If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "org5"))) > 0 Then
                MyO5 = TelneLio.AllCRFunctions.FN(reader, "org5")
            End If
        End If
        ' Closing here frees the connection for the FindSetupField calls below, which are handed
        ' the same connection.
        reader.Close()

        ' Keying by caption makes the enumeration come out alphabetised by visible text, with the
        ' column code stored as the value. Captions must be distinct: SortedList.Add throws
        ' ArgumentException on a duplicate key. For example, an org caption configured as
        ' "Recruiter" would collide with the fixed "Recruiter" entry and stop the method.
        Dim MyHASH As New SortedList
        MyHASH.Add("Status", "STATUS")
        MyHASH.Add("Req Type", "TYPE")
        MyHASH.Add("Date Requested", "OPENDATE")
        MyHASH.Add("Date Needed", "DATENEEDED")
        ' The supervisor caption is used as a key with no suffix. If it comes back as an empty
        ' string it is still listed, with blank text, because the loop below filters only keys
        ' that start with "(Misc".
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("reqsupervisorcaption", "setup", con, ""), "SUPER")
        MyHASH.Add(MyO1, "OLEVEL1")
        MyHASH.Add(MyO2, "OLEVEL2")
        MyHASH.Add(MyO3, "OLEVEL3")
        MyHASH.Add(MyO4, "OLEVEL4")
        MyHASH.Add(MyO5, "OLEVEL5")
        MyHASH.Add("Salary Grade", "SALARYGRADE")
        MyHASH.Add("From Salary", "SALFROM")
        MyHASH.Add("To Salary", "SALTO")
        MyHASH.Add("Recruiter", "RECRUITER")
        MyHASH.Add("Applicants Attached", "APPSATTACHED")
        MyHASH.Add("Requisition Reason", "WHYOPEN")
        MyHASH.Add("FT/PT", "FTPT")
        MyHASH.Add("Attachments", "FORMS")
        ' The " (MiscN)" suffix keeps the twenty misc keys distinct and marks unconfigured ones.
        ' An empty caption leaves the key " (Misc1)", which starts with "(Misc" after Trim and is
        ' skipped below. Example: rmisc4caption "Region" gives the listed key "Region (Misc4)".
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc1caption", "setup", con, "") & " (Misc1)", "MISC1")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc2caption", "setup", con, "") & " (Misc2)", "MISC2")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc3caption", "setup", con, "") & " (Misc3)", "MISC3")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc4caption", "setup", con, "") & " (Misc4)", "MISC4")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc5caption", "setup", con, "") & " (Misc5)", "MISC5")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc6caption", "setup", con, "") & " (Misc6)", "MISC6")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc7caption", "setup", con, "") & " (Misc7)", "MISC7")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc8caption", "setup", con, "") & " (Misc8)", "MISC8")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc9caption", "setup", con, "") & " (Misc9)", "MISC9")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc10caption", "setup", con, "") & " (Misc10)", "MISC10")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc11caption", "setup", con, "") & " (Misc11)", "MISC11")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc12caption", "setup", con, "") & " (Misc12)", "MISC12")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc13caption", "setup", con, "") & " (Misc13)", "MISC13")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc14caption", "setup", con, "") & " (Misc14)", "MISC14")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc15caption", "setup", con, "") & " (Misc15)", "MISC15")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc16caption", "setup", con, "") & " (Misc16)", "MISC16")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc17caption", "setup", con, "") & " (Misc17)", "MISC17")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc18caption", "setup", con, "") & " (Misc18)", "MISC18")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc19caption", "setup", con, "") & " (Misc19)", "MISC19")
        MyHASH.Add(TelneLio.AllCRFunctions.FindSetupField("rmisc20caption", "setup", con, "") & " (Misc20)", "MISC20")
        MyHASH.Add("Applicants Added Today", "APPSTODAY")
        MyHASH.Add("# of Routings", "ROUTINGS")
        MyHASH.Add("Days Open", "DAYSOPEN")
        MyHASH.Add("Last Approval Date", "LASTAPPROVALDATE")
        MyHASH.Add("First Approval Date", "FIRSTAPPROVALDATE")
        MyHASH.Add("Hire Date", "HIREDATE")
        MyHASH.Add("Days Between Open and Approval", "OPENTOAPPROVAL")
        MyHASH.Add("Applicant Hired", "APPHIRED")
        MyHASH.Add("Original Openings", "REALOPENINGS")
        MyHASH.Add("Number Hired", "NUMBERHIRED")
        MyHASH.Add("Openings Left", "OPENINGSLEFT")
        MyHASH.Add("Post Until", "POSTUNTIL")
        MyHASH.Add("Open Date", "POSTDATE")
        ' Adding the string "" creates a ListItem whose text and value are both empty, giving the
        ' blank first entry without going through AddItem.
        WhichCombo.Items.Add("")
        For Each DE As DictionaryEntry In MyHASH
            ' Trim removes the leading space left by an empty misc caption, so Left(…, 5) sees
            ' "(Misc" exactly for unconfigured fields and for no other entry.
            If Left(Trim(CStr(DE.Key)), 5) <> "(Misc" Then
                Dim NewOne As New ListItem
                NewOne.Value = CStr(DE.Value)
                NewOne.Text = CStr(DE.Key)
                WhichCombo.Items.Add(NewOne)
            End If
        Next
        ' Selects the blank first entry.
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Lists inbox columns in array-index order, with no sorting, as column code values and caption
    ''' texts. The twenty applicant misc columns take their captions from FindSetupField through the
    ''' same " (MiscN)" suffix scheme used in PopReqListCombo. Fixed entries always appear; misc
    ''' entries appear only when configured.
    ''' </summary>
    Public Sub PopInboxCombo(WhichCombo As DropDownList, ByRef con As SqlClient.SqlConnection)

        'Find values to place into a combo, then sort and populate
        Dim MyValue(63) As String
        ' Both arrays have upper bound 63, giving 64 slots, but the loop visits only 0 to 62.
        ' Slots 3 and 63 are never assigned and stay Nothing.
        Dim MyText(63) As String
        MyValue(0) = "APPDATE"
        MyText(0) = "Application Date"
        MyValue(1) = "STATUS"
        MyText(1) = "Overall Status"
        MyValue(2) = "RESUME"
        MyText(2) = "Resume"
        MyValue(4) = "NOTES"
        MyText(4) = "Notes"
        MyValue(5) = "ADDNOTE"
        MyText(5) = "Add Note"
        MyValue(6) = "ROUTINGS"
        MyText(6) = "Routings"
        MyValue(7) = "ROUTESTATS"
        MyText(7) = "Routing Stats"
        MyValue(8) = "APPCORR"
        MyText(8) = "Correspondence"
        MyValue(9) = "ADDCORR"
        MyText(9) = "Send Email"
        MyValue(10) = "INVITES"
        MyText(10) = "Interviews"
        MyValue(11) = "SKILLS"
        MyText(11) = "Experience"
        MyValue(12) = "HISTORY"
        MyText(12) = "History"
        MyValue(13) = "APPLICATION"
        MyText(13) = "Application"
        MyValue(14) = "ONLINEREQ"
        MyText(14) = "Web Requisition"
        MyValue(15) = "REQS"
        MyText(15) = "Assigned Requisitions Link"
        MyValue(16) = "OFFER"
        MyText(16) = "Offers"
        MyValue(17) = "REFERENCES"
        MyText(17) = "References"
        MyValue(18) = "POSITION"
        MyText(18) = "Position Desired"
        MyValue(19) = "REFERRAL"
        MyText(19) = "Referral Source"
        MyValue(20) = "SALDES"
        MyText(20) = "Desired Salary"
        MyValue(21) = "PHONE"
        MyText(21) = "Primary Phone"
        MyValue(22) = "CITYSTATE"
        MyText(22) = "City, State/Province"
        MyValue(23) = "APPFORMS"
        MyText(23) = "Attachments"
        MyValue(24) = "SECURITYCLEARANCE"
        MyText(24) = "Security Clearance"
        MyValue(25) = "MILITARYHISTORY"
        MyText(25) = "Military History"
        MyValue(26) = "MISC1"
        ' An empty amisc caption leaves the text " (Misc1)" and so on. The loop hides these, so
        ' only configured applicant misc columns are offered.
        MyText(26) = TelneLio.AllCRFunctions.FindSetupField("amisc1caption", "setup", con, "") & " (Misc1)"
        MyValue(27) = "MISC2"
        MyText(27) = TelneLio.AllCRFunctions.FindSetupField("amisc2caption", "setup", con, "") & " (Misc2)"
        MyValue(28) = "MISC3"
        MyText(28) = TelneLio.AllCRFunctions.FindSetupField("amisc3caption", "setup", con, "") & " (Misc3)"
        MyValue(29) = "MISC4"
        MyText(29) = TelneLio.AllCRFunctions.FindSetupField("amisc4caption", "setup", con, "") & " (Misc4)"
        MyValue(30) = "MISC5"
        MyText(30) = TelneLio.AllCRFunctions.FindSetupField("amisc5caption", "setup", con, "") & " (Misc5)"
        MyValue(31) = "MISC6"
        MyText(31) = TelneLio.AllCRFunctions.FindSetupField("amisc6caption", "setup", con, "") & " (Misc6)"
        MyValue(32) = "MISC7"
        MyText(32) = TelneLio.AllCRFunctions.FindSetupField("amisc7caption", "setup", con, "") & " (Misc7)"
        MyValue(33) = "MISC8"
        MyText(33) = TelneLio.AllCRFunctions.FindSetupField("amisc8caption", "setup", con, "") & " (Misc8)"
        MyValue(34) = "MISC9"
        MyText(34) = TelneLio.AllCRFunctions.FindSetupField("amisc9caption", "setup", con, "") & " (Misc9)"
        MyValue(35) = "MISC10"
        MyText(35) = TelneLio.AllCRFunctions.FindSetupField("amisc10caption", "setup", con, "") & " (Misc10)"
        MyValue(36) = "MISC11"
        MyText(36) = TelneLio.AllCRFunctions.FindSetupField("amisc11caption", "setup", con, "") & " (Misc11)"
        MyValue(37) = "MISC12"
        MyText(37) = TelneLio.AllCRFunctions.FindSetupField("amisc12caption", "setup", con, "") & " (Misc12)"
        MyValue(38) = "MISC13"
        MyText(38) = TelneLio.AllCRFunctions.FindSetupField("amisc13caption", "setup", con, "") & " (Misc13)"
        MyValue(39) = "MISC14"
        MyText(39) = TelneLio.AllCRFunctions.FindSetupField("amisc14caption", "setup", con, "") & " (Misc14)"
        MyValue(40) = "MISC15"
        MyText(40) = TelneLio.AllCRFunctions.FindSetupField("amisc15caption", "setup", con, "") & " (Misc15)"
        MyValue(41) = "MISC16"
        MyText(41) = TelneLio.AllCRFunctions.FindSetupField("amisc16caption", "setup", con, "") & " (Misc16)"
        MyValue(42) = "MISC17"
        MyText(42) = TelneLio.AllCRFunctions.FindSetupField("amisc17caption", "setup", con, "") & " (Misc17)"
        MyValue(43) = "MISC18"
        MyText(43) = TelneLio.AllCRFunctions.FindSetupField("amisc18caption", "setup", con, "") & " (Misc18)"
        MyValue(44) = "MISC19"
        MyText(44) = TelneLio.AllCRFunctions.FindSetupField("amisc19caption", "setup", con, "") & " (Misc19)"
        MyValue(45) = "MISC20"
        MyText(45) = TelneLio.AllCRFunctions.FindSetupField("amisc20caption", "setup", con, "") & " (Misc20)"
        'Not 46, left blank
        MyValue(47) = "STATUSACTION"
        MyText(47) = "Status Action"
        MyValue(48) = "MAKEOFFER"
        MyText(48) = "Request Offer"
        MyValue(49) = "REQLISTCODE"
        MyText(49) = "Attached Reqs (Code)"
        MyValue(50) = "REQLISTDESC"
        MyText(50) = "Attached Reqs (Desc)"
        MyValue(51) = "REQLISTBOTH"
        MyText(51) = "Attached Reqs (Code: Desc)"
        MyValue(52) = "REQLISTSTATUS"
        MyText(52) = "Attached Reqs (Code: Status)"
        MyValue(53) = "REQLISTDESCSTATUS"
        MyText(53) = "Attached Reqs (Desc: Status)"
        MyValue(54) = "REQLISTASSIGN"
        MyText(54) = "Attached Reqs (Code: Assign Date)"
        MyValue(55) = "REQLISTDESCASSIGN"
        MyText(55) = "Attached Reqs (Desc: Assign Date)"
        MyValue(56) = "REQLISTSCORE"
        MyText(56) = "Attached Reqs (Desc: Score)"
        MyValue(57) = "LASTASSIGNDATE"
        MyText(57) = "Last Assign Date"
        MyValue(58) = "APPLNUM"
        MyText(58) = "Applicant #"
        MyValue(59) = "USERRANKING"
        MyText(59) = "User Ranking"
        MyValue(60) = "ETHNIC"
        MyText(60) = "Ethnic Origin"
        MyValue(61) = "GENDER"
        MyText(61) = "Gender"
        MyValue(62) = "LIURL"
        MyText(62) = "LinkedIn URL"
        ' Adding the plain string "" gives an empty-text, empty-value first entry.
        WhichCombo.Items.Add("")
        ' Each slot passes three filters in turn. Its trimmed text must not start with "(Misc" (an
        ' unconfigured misc field), its value must be nonblank (unassigned slots such as 3 are
        ' Nothing, which Len and Trim treat as ""), and its text must be nonblank. Example: slot 3
        ' is skipped; slot 26 with caption "Shift" is listed as "Shift (Misc1)".
        For z As Integer = 0 To 62
            If Left(Trim(MyText(z)), 5) <> "(Misc" Then
                If Len(Trim(MyValue(z))) > 0 Then
                    Dim NewOne As New ListItem
                    NewOne.Value = MyValue(z)
                    NewOne.Text = MyText(z)
                    If Len(Trim(MyText(z))) > 0 Then
                        WhichCombo.Items.Add(NewOne)
                    End If
                End If
            End If
        Next
        ' Selects the blank first entry.
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Lists rows of setupattachments on the caller's open connection, using TU(seq) as the value
    ''' and the file name as the text, in filename order. The blank first entry is added but nothing
    ''' is selected here, so any existing selection state of the ListBox is left as it was.
    ''' </summary>
    Public Sub PopAttachments(WhichBox As ListBox, ByRef con As SqlClient.SqlConnection)

        'Find values to place into a list box

        AddItem(WhichBox, "", "")
        Dim sqlComm As New SqlClient.SqlCommand("select seq,filename from setupattachments order by filename", con)
        ' The connection is not opened here; it must already be open when ExecuteReader runs.
        Dim reader As SqlClient.SqlDataReader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                AddItem(WhichBox, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "seq")), TelneLio.AllCRFunctions.FN(reader, "filename"))
            Loop
        End If
        reader.Close()

    End Sub
    ''' <summary>
    ''' WhichTable is written into the SQL text as the table name, so it must name a table that has
    ''' seq and name columns. Each row becomes TU(seq) as the value and name as the text, in name
    ''' order, after a blank entry that ends up selected.
    ''' </summary>
    Public Sub PopJBAccount(WhichCombo As DropDownList, WhichTable As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values for job boards to place into a combo
        ' (Pass in table)

        AddItem(WhichCombo, "", "")
        Dim sqlComm As New SqlClient.SqlCommand("select seq,name from " & WhichTable & " order by name", con)
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "seq")), TelneLio.AllCRFunctions.FN(reader, "name"))
            Loop
        End If
        reader.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Lists application statuses (codetables "ST") for a combo, keeping each active status whose
    ''' n1 role number matches at least one caller flag set to "Y". IsOverall True further restricts
    ''' the list to rows with c1 = 'Y'. The result is alphabetised by description, with a blank
    ''' entry first and selected.
    ''' </summary>
    Public Sub PopAppStatusCombo(WhichCombo As DropDownList, ByRef con As SqlClient.SqlConnection, IsRecruiter As String, _
                                 IsHM As String, IsEval As String, IsOverall As Boolean)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Pass in SQL Connection)

        WhichCombo.Items.Add("")
        ' Keyed by descr, not code, so enumeration orders entries by visible text. The value
        ' stored is the trimmed code. When two statuses share a description, only the first one
        ' read is listed.
        Dim MySortedList As New SortedList
        Dim sqlComm As SqlClient.SqlCommand
        If IsOverall = True Then
            sqlComm = New SqlClient.SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and c1='Y' and isnull(inactive,'')<>'Y' order by descr", con)
        Else
            sqlComm = New SqlClient.SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and isnull(inactive,'')<>'Y' order by descr", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                ' n1 works as a sum of roles: 1 checks IsRecruiter, 2 checks IsHM, 4 checks
                ' IsEval, and 3, 5, 6 and 7 combine them. For example, 5 (1 + 4) includes the
                ' status when either IsRecruiter or IsEval is "Y". Both "5" and "5.00" forms
                ' match. Any other n1, such as blank, 0 or 8, never adds the row.
                Select Case TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "n1"))
                    Case "1", "1.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "2", "2.00"
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    ' When both flags are "Y" the second test finds the description already
                    ' present and skips it, so a status is never listed twice.
                    Case "3", "3.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "4", "4.00"
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "5", "5.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "6", "6.00"
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    ' 7 includes the status for any of the three flags; the Contains guard again
                    ' stops a second insertion.
                    Case "7", "7.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                End Select
            Loop
        End If
        reader.Close()
        ' Value is TU of the stored code and text is the trimmed description, in key order.
        ' Example: with IsRecruiter "Y", rows "Screened" (n1 1) and "Hired" (n1 3) are listed
        ' Hired, then Screened.
        If MySortedList.Keys.Count > 0 Then
            For Each DE As DictionaryEntry In MySortedList
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(CStr(DE.Value)), Trim(CStr(DE.Key)))
            Next
        End If
        ' Selects the blank first entry.
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Applies the same n1 role rules and IsOverall filter as PopAppStatusCombo but fills a
    ''' ListBox. It opens its own connection from ConString and closes it after the reader.
    ''' </summary>
    Public Sub PopAppStatusList(Whichlist As ListBox, ConString As String, IsRecruiter As String, _
                                 IsHM As String, IsEval As String, IsOverall As Boolean)

        'Call SQL and find values to place into a list box, then sort and populate
        ' (Pass in conn string)

        Whichlist.Items.Add("")
        Dim MySortedList As New SortedList
        Dim sqlConn As New SqlClient.SqlConnection(ConString)
        Dim sqlComm As SqlClient.SqlCommand
        If IsOverall = True Then
            sqlComm = New SqlClient.SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and c1='Y' and isnull(inactive,'')<>'Y' order by descr", sqlConn)
        Else
            sqlComm = New SqlClient.SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and isnull(inactive,'')<>'Y' order by descr", sqlConn)
        End If
        ' The connection is opened only after the command has been chosen; it is closed right
        ' after the reader, before the ListBox is filled.
        sqlConn.Open()
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                Select Case TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "n1"))
                    Case "1", "1.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "2", "2.00"
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "3", "3.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "4", "4.00"
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "5", "5.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "6", "6.00"
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "7", "7.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                End Select
            Loop
        End If
        reader.Close()
        sqlConn.Close()
        If MySortedList.Keys.Count > 0 Then
            For Each DE As DictionaryEntry In MySortedList
                AddItem(Whichlist, TelneLio.AllCRFunctions.TU(CStr(DE.Value)), Trim(CStr(DE.Key)))
            Next
        End If
        ' ClearSelection leaves every item unselected, including the blank first one. This differs
        ' from the combo version, which selects index 0.
        Whichlist.ClearSelection()

    End Sub
    ''' <summary>
    ''' Like PopAppStatusList but uses the caller's open connection and keeps inactive statuses.
    ''' Active statuses are listed alphabetically first, then one separator, then inactive statuses
    ''' alphabetically, with nothing left selected.
    ''' </summary>
    Public Sub PopAppStatusListWithInactive(Whichlist As ListBox, ByRef con As SqlClient.SqlConnection, IsRecruiter As String, _
                                 IsHM As String, IsEval As String, IsOverall As Boolean)

        'Call SQL and find values to place into a list box, then sort and populate
        ' (Pass in SQL Connection)

        Whichlist.Items.Add("")
        ' Keys are the inactive value, "-", then descr, compared ordinally by character code. A
        ' key whose inactive part is empty starts with "-", which sorts before "N-", which sorts
        ' before "Y-", so inactive statuses land at the end. Ordinal order is also case sensitive,
        ' so within a group "b…" sorts after "Z…".
        Dim MySortedList As New SortedList(System.StringComparer.Ordinal)
        Dim w1 As Integer = 0
        Dim sqlComm As SqlClient.SqlCommand
        If IsOverall = True Then
            ' Because the SortedList reorders everything, this SQL ordering decides only which row
            ' survives when two rows produce the same combined key.
            sqlComm = New SqlClient.SqlCommand("select code,descr,n1,c1,inactive from codetables where wtable='ST' and c1='Y' order by isnull(inactive,'N'),descr", con)
        Else
            sqlComm = New SqlClient.SqlCommand("select code,descr,n1,c1,inactive from codetables where wtable='ST' order by isnull(inactive,'N'),descr", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                Select Case TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "n1"))
                    Case "1", "1.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            ' The combined key means an active and an inactive status with the
                            ' same description are both listed, one in each group.
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "2", "2.00"
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "3", "3.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "4", "4.00"
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "5", "5.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "6", "6.00"
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                    Case "7", "7.00"
                        If TelneLio.AllCRFunctions.TU(IsRecruiter) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsHM) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                        If TelneLio.AllCRFunctions.TU(IsEval) = "Y" Then
                            If MySortedList.Contains(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr")) = False Then
                                MySortedList.Add(TelneLio.AllCRFunctions.FN(reader, "inactive") & "-" & TelneLio.AllCRFunctions.FN(reader, "descr"), Trim(TelneLio.AllCRFunctions.FN(reader, "code")))
                            End If
                        End If
                End Select
            Loop
        End If
        reader.Close()
        If MySortedList.Keys.Count > 0 Then
            For Each DE As DictionaryEntry In MySortedList
                ' Only keys that begin exactly "Y-" count as inactive. The separator goes in
                ' before the first of them, and the ordinal ordering keeps them contiguous, so it
                ' appears once between the groups.
                If Left(CStr(DE.Key), 2) = "Y-" Then
                    If w1 = 0 Then
                        AddItem(Whichlist, "", "----------- Inactive -----------")
                    End If
                    w1 += 1
                End If
                ' The text drops everything up to and including the first hyphen; the 10000 length
                ' simply reaches the end. Example: "Y-On Hold" has its hyphen at position 2, so
                ' Mid starts at 3 and yields "On Hold". Later hyphens survive: "N-Pre-screen"
                ' gives "Pre-screen".
                AddItem(Whichlist, TelneLio.AllCRFunctions.TU(CStr(DE.Value)), Trim(Mid(CStr(DE.Key), InStr(CStr(DE.Key), "-") + 1, 10000)))
            Next
        End If
        ' Leaves nothing selected, the blank entry included.
        Whichlist.ClearSelection()

    End Sub
    ''' <summary>
    ''' ListBox counterpart of the non-RF branch of PopComboWithInactive: active codes, then a
    ''' separator, then inactive codes, each group in descr order. There is no RF special case. The
    ''' caller's open connection is used and the blank entry is selected at the end.
    ''' </summary>
    Public Sub PopListWithInactive(WhichCombo As ListBox, WhichTable As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a list box, then sort and populate
        ' (Code Value Table Item and SQL Connection must be passed in.)

        WhichCombo.Items.Add("")
        ' Sorting on isnull(inactive,'N') keeps the 'Y' rows together at the end, which the single
        ' separator relies on.
        Dim sqlComm As New SqlClient.SqlCommand("select code,descr,inactive from codetables where wtable=@wtable order by isnull(inactive,'N'),descr", con)
        sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Dim w1 As Integer = 0
            Do While reader.Read() = True
                If TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "inactive")) = "Y" Then
                    If w1 = 0 Then
                        AddItem(WhichCombo, "", "----------- Inactive -----------")
                    End If
                    w1 += 1
                End If
                ' Items are built inline rather than through AddItem, with the same TU(code) value
                ' and descr text.
                Dim NewOne As New ListItem
                NewOne.Value = TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))
                NewOne.Text = TelneLio.AllCRFunctions.FN(reader, "descr")
                WhichCombo.Items.Add(NewOne)
            Loop
        End If
        reader.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' ListBox list of active codes for WhichTable in descr order, on the caller's open connection,
    ''' with a blank first entry that ends up selected. It has no RF merge and no inactive handling.
    ''' </summary>
    Public Sub PopListCon(WhichCombo As ListBox, WhichTable As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a list box, then sort and populate
        ' (Code Value Table Item and SQL Connection must be passed in.)

        WhichCombo.Items.Add("")
        Dim sqlComm As New SqlClient.SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", con)
        sqlComm.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                Dim NewOne As New ListItem
                NewOne.Value = TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code"))
                NewOne.Text = TelneLio.AllCRFunctions.FN(reader, "descr")
                WhichCombo.Items.Add(NewOne)
            Loop
        End If
        reader.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Items in order: blank, N/No, Y/Yes, then X/Info Withheld only when requested. The blank
    ''' entry is selected before the optional entry is appended, and appending does not move the
    ''' selection.
    ''' </summary>
    Public Sub PopYesNo(WhichCombo As DropDownList, Optional InfoWithheld As Boolean = False)

        'Place fixed values into a combo

        AddItem(WhichCombo, "", "")
        AddItem(WhichCombo, "N", "No")
        AddItem(WhichCombo, "Y", "Yes")
        WhichCombo.SelectedIndex = 0
        If InfoWithheld = True Then
            AddItem(WhichCombo, "X", "Info Withheld")
        End If

    End Sub
    ''' <summary>
    ''' The "X" value matches the "Info Withheld" value used by PopYesNo.
    ''' </summary>
    Public Sub PopGender(WhichCombo As DropDownList)

        'Place fixed values into a combo

        AddItem(WhichCombo, "", "")
        AddItem(WhichCombo, "M", "Male")
        AddItem(WhichCombo, "F", "Female")
        AddItem(WhichCombo, "X", "Info Withheld")
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Lists enabled users, excluding ADMIN, as TU(userid) values with username texts, sorted by
    ''' username. The TU form of WhichType picks the filter: "R" recruiters, "H" hiring-manager
    ''' users, "B" either, "A" all. Any other value is treated as a login group name, and a blank
    ''' entry comes first and is selected.
    ''' </summary>
    Public Sub PopUserCombo(WhichCombo As DropDownList, WhichType As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Pass in SQL Connection)

        WhichCombo.Items.Add("")
        Dim sqlComm As SqlClient.SqlCommand
        If TelneLio.AllCRFunctions.TU(WhichType) = "R" Then
            ' ADMIN is excluded on rtrim(upper(userid)), so variants such as "admin" or "Admin "
            ' are left out as well. Rows with disabled = 'Y' never appear.
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "H" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "B" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "A" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        Else
            ' The group name is passed as the @logingroup parameter, TU(WhichType), with an empty
            ' string substituted for Nothing.
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and logingroup=@logingroup and isnull(disabled,'')<>'Y' order by username", con)
            sqlComm.Parameters.AddWithValue("@logingroup", If(TelneLio.AllCRFunctions.TU(WhichType), ""))
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "userid")), TelneLio.AllCRFunctions.FN(reader, "username"))
            Loop
        End If
        reader.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' The WithAllUsers flag changes only the label of the blank first entry. The accepted types
    ''' are "R", "H", "S", "B" and "A", where "S" runs the same hiring-manager query as "H". There
    ''' is no login-group fallback in this overload.
    ''' </summary>
    Public Sub PopUserCombo(WhichCombo As DropDownList, WhichType As String, ByRef con As SqlClient.SqlConnection, WithAllUsers As Boolean)

        'Call SQL and find values to place into a combo, then sort and populate
        ' (Pass in SQL Connection)

        If WithAllUsers = True Then
            ' The "All Users" entry still has an empty value, so SelectedValue is "" whether it is
            ' labelled "All Users" or left blank.
            AddItem(WhichCombo, "", "All Users")
        Else
            AddItem(WhichCombo, "", "")
        End If
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        If TelneLio.AllCRFunctions.TU(WhichType) = "R" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "H" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "S" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "B" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "A" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "userid")), TelneLio.AllCRFunctions.FN(reader, "username"))
            Loop
        End If
        reader.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' ListBox list of enabled non-ADMIN users for the types "R", "H", "B" and "A", using
    ''' TU(userid) values and username texts in username order. The caller's open connection is
    ''' used, and the blank first entry is then selected with any exception swallowed.
    ''' </summary>
    Public Sub PopUserList(WhichCombo As ListBox, WhichType As String, ByRef con As SqlClient.SqlConnection)

        'Call SQL and find values to place into a list box, then sort and populate

        WhichCombo.Items.Add("")
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        If TelneLio.AllCRFunctions.TU(WhichType) = "R" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "H" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "B" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "A" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                Dim NewOne As New ListItem
                NewOne.Value = TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "userid"))
                NewOne.Text = TelneLio.AllCRFunctions.FN(reader, "username")
                WhichCombo.Items.Add(NewOne)
            Loop
        End If
        reader.Close()
        Try
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same user list as the three-argument ListBox overload. The blank entry is selected only when
    ''' HighlightFirst is True; otherwise the ListBox's selection is not touched.
    ''' </summary>
    Public Sub PopUserList(WhichCombo As ListBox, WhichType As String, ByRef con As SqlClient.SqlConnection, HighlightFirst As Boolean)

        'Call SQL and find values to place into a list box, then sort and populate

        WhichCombo.Items.Add("")
        Dim sqlComm As SqlClient.SqlCommand = Nothing
        If TelneLio.AllCRFunctions.TU(WhichType) = "R" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "H" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "B" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TelneLio.AllCRFunctions.TU(WhichType) = "A" Then
            sqlComm = New SqlClient.SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                Dim NewOne As New ListItem
                NewOne.Value = TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "userid"))
                NewOne.Text = TelneLio.AllCRFunctions.FN(reader, "username")
                WhichCombo.Items.Add(NewOne)
            Loop
        End If
        reader.Close()
        ' When HighlightFirst is False nothing is selected here; when True, any selection
        ' exception is swallowed.
        If HighlightFirst = True Then
            Try
                WhichCombo.SelectedIndex = 0
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' Lists requisitions as "CODE: description" with TU(code) as the value, in descr order, after
    ''' a blank entry that ends up selected. Which requisitions appear depends on the "ofccprs"
    ''' setup value, which passes through BE with "," before use.
    ''' </summary>
    Public Sub PopSReq(WhichCombo As DropDownList, ByRef con As SqlClient.SqlConnection)

        'Find values to place into a combo, then sort and populate
        'Allows only reqs from certain status codes

        AddItem(WhichCombo, "", "")
        Dim GotApp As String = TelneLio.AllCRFunctions.BE(TelneLio.AllCRFunctions.FindSetupField("ofccprs", "setup", con, ""), ",")
        Dim sqlComm As SqlClient.SqlCommand
        ' A setup value made only of commas and spaces counts as empty. For example, "" or ",,"
        ' gives length 0 after the commas are removed and the rest is trimmed, and then every
        ' requisition is listed.
        If Len(Trim(Replace(GotApp, ",", ""))) <= 0 Then
            sqlComm = New SqlClient.SqlCommand("select code,descr from requisition order by descr", con)
        Else
            GotApp = Replace(GotApp, ",", "','")
            sqlComm = New SqlClient.SqlCommand("select code,descr from requisition where status in ('LSDGKSDJG" & GotApp & "LDSGJLSDKGJHFFDHDFH') order by descr", con)
        End If
        Dim reader As SqlClient.SqlDataReader
        reader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read() = True
                ' Example: code "r12", descr " Analyst " gives value TU("r12") and text TU("r12")
                ' & ": Analyst", the description trimmed on both sides.
                AddItem(WhichCombo, TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")), TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "code")) & ": " & Trim(TelneLio.AllCRFunctions.FN(reader, "descr")))
            Loop
        End If
        reader.Close()
        WhichCombo.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Fixed time-zone names with upper-case values and mixed-case texts, after a blank entry.
    ''' Nothing is selected here, so the DropDownList's own default selection applies.
    ''' </summary>
    Public Sub PopTZ(WhichCombo As DropDownList)

        'Place time zones into a combo

        AddItem(WhichCombo, "", "")
        AddItem(WhichCombo, "ATLANTIC", "Atlantic")
        AddItem(WhichCombo, "EASTERN", "Eastern")
        AddItem(WhichCombo, "INDIANA", "Indiana (East)")
        AddItem(WhichCombo, "CENTRAL", "Central")
        AddItem(WhichCombo, "MOUNTAIN", "Mountain")
        AddItem(WhichCombo, "ARIZONA", "Arizona")
        AddItem(WhichCombo, "PACIFIC", "Pacific")
        AddItem(WhichCombo, "ALASKA", "Alaska")
        AddItem(WhichCombo, "HAWAII", "Hawaii")

    End Sub
    ''' <summary>
    ''' Adds a blank entry and fourteen fixed date ranges; nothing is selected here. Each value is a
    ''' count followed by a unit letter D, W, M or Y, or "ALL" for no limit.
    ''' </summary>
    Public Sub PopRange(WhichCombo As DropDownList)

        'Pop with range of dates, either given days, weeks, months, or all

        Dim MyRange1 As New ListItem
        Dim MyRange2 As New ListItem
        Dim MyRange3 As New ListItem
        Dim MyRange4 As New ListItem
        Dim MyRange5 As New ListItem
        Dim MyRange6 As New ListItem
        Dim MyRange7 As New ListItem
        Dim MyRange8 As New ListItem
        Dim MyRange9 As New ListItem
        Dim MyRange10 As New ListItem
        Dim MyRange11 As New ListItem
        Dim MyRange12 As New ListItem
        Dim MyRange13 As New ListItem
        Dim MyRange14 As New ListItem

        ' Example of the encoding: "2W" pairs with "Last 2 Weeks" and "1Y" with "Last Year"; code
        ' reading the selection must parse this count-and-unit form.
        MyRange1.Value = "1D"
        MyRange2.Value = "2D"
        MyRange3.Value = "3D"
        MyRange4.Value = "5D"
        MyRange5.Value = "2W"
        MyRange6.Value = "3W"
        MyRange7.Value = "1M"
        MyRange8.Value = "2M"
        MyRange9.Value = "3M"
        MyRange10.Value = "4M"
        MyRange11.Value = "6M"
        MyRange12.Value = "1Y"
        MyRange13.Value = "2Y"
        MyRange14.Value = "ALL"

        MyRange1.Text = "Last Day"
        MyRange2.Text = "Last 2 Days"
        MyRange3.Text = "Last 3 Days"
        MyRange4.Text = "Last 5 Days"
        MyRange5.Text = "Last 2 Weeks"
        MyRange6.Text = "Last 3 Weeks"
        MyRange7.Text = "Last Month"
        MyRange8.Text = "Last 2 Months"
        MyRange9.Text = "Last 3 Months"
        MyRange10.Text = "Last 4 Months"
        MyRange11.Text = "Last 6 Months"
        MyRange12.Text = "Last Year"
        MyRange13.Text = "Last 2 Years"
        MyRange14.Text = "Forever"

        ' The display order is the order of these Items.Add calls, starting with the blank entry
        ' from the plain string "".
        WhichCombo.Items.Add("")
        WhichCombo.Items.Add(MyRange1)
        WhichCombo.Items.Add(MyRange2)
        WhichCombo.Items.Add(MyRange3)
        WhichCombo.Items.Add(MyRange4)
        WhichCombo.Items.Add(MyRange5)
        WhichCombo.Items.Add(MyRange6)
        WhichCombo.Items.Add(MyRange7)
        WhichCombo.Items.Add(MyRange8)
        WhichCombo.Items.Add(MyRange9)
        WhichCombo.Items.Add(MyRange10)
        WhichCombo.Items.Add(MyRange11)
        WhichCombo.Items.Add(MyRange12)
        WhichCombo.Items.Add(MyRange13)
        WhichCombo.Items.Add(MyRange14)

    End Sub
    ''' <summary>
    ''' Fixed setup pages: each value is an .aspx file name and each text its label. No blank entry
    ''' is added and no selection is set, so the first page listed is what the DropDownList shows by
    ''' default.
    ''' </summary>
    Public Sub PopSSSetupTypes(WhichCombo As DropDownList)

        'Add questionnaire types into the combo (agency, first page, etc.)

        AddItem(WhichCombo, "SSAddInfo.aspx", "Additional Info")
        AddItem(WhichCombo, "SSAgreement.aspx", "Applicant Agreement")
        AddItem(WhichCombo, "SSAppQ.aspx", "Application Questions")
        AddItem(WhichCombo, "SSAttachments.aspx", "Attachments")
        AddItem(WhichCombo, "SSBrowseReqs.aspx", "'Browse Open Reqs' Page")
        AddItem(WhichCombo, "SSContactInfo.aspx", "Contact Information")
        AddItem(WhichCombo, "SSContactUs.aspx", "'Contact Us' Page")
        AddItem(WhichCombo, "SSCoverLetter.aspx", "Cover Letter")
        AddItem(WhichCombo, "SSLinks.aspx", "Custom Links")
        AddItem(WhichCombo, "SSEducation.aspx", "Education")
        AddItem(WhichCombo, "SSEmpRef.aspx", "Employee Referral")
        AddItem(WhichCombo, "SSForgotLogin.aspx", "Forgot Login Email")
        AddItem(WhichCombo, "SSGeneral.aspx", "General")
        AddItem(WhichCombo, "SSLogin.aspx", "Login Page")
        AddItem(WhichCombo, "SSMilitaryHistory.aspx", "Military History")
        AddItem(WhichCombo, "SSNPNotif.aspx", "New Position Notification")
        AddItem(WhichCombo, "SSMisc.aspx", "Miscellaneous")
        AddItem(WhichCombo, "SSPasswordGeneration.aspx", "Password Generation")
        AddItem(WhichCombo, "SSPasswordRetrieval.aspx", "Password Retrieval")
        AddItem(WhichCombo, "SSPersonalInfo.aspx", "Personal Information")
        AddItem(WhichCombo, "SSPrevEmp.aspx", "Previous Employment")
        AddItem(WhichCombo, "SSReferences.aspx", "References")
        AddItem(WhichCombo, "SSReqQ.aspx", "Requisition Questions")
        AddItem(WhichCombo, "SSResume.aspx", "Resume")
        AddItem(WhichCombo, "SSSecurityClearance.aspx", "Security Clearance")
        AddItem(WhichCombo, "SSSkills.aspx", "Skills")

    End Sub
    ''' <summary>
    ''' LicenseType is compared with "1" exactly, without TU or Trim, so " 1" or "01" takes the
    ''' other branch. "1" yields two entries; any other value yields five agency-portal pages
    ''' followed by the same two.
    ''' </summary>
    Public Sub PopWebsiteTypes(WhichCombo As Telerik.Web.UI.RadComboBox, LicenseType As String)

        'Add website types into the combo (agency, first page, etc.)

        If LicenseType = "1" Then
            AddItem(WhichCombo, "CareersMain.aspx", "Career Portal")
            AddItem(WhichCombo, "OLGeneral.aspx", "E-Offer Letter")
        Else
            AddItem(WhichCombo, "VPActions.aspx", "Agency Portal - Actions")
            AddItem(WhichCombo, "VPAgencies.aspx", "Agency Portal - Agencies")
            AddItem(WhichCombo, "VPEMails.aspx", "Agency Portal - Emails")
            AddItem(WhichCombo, "VPInstructions.aspx", "Agency Portal - Instructions")
            AddItem(WhichCombo, "VPSetup.aspx", "Agency Portal - Setup")
            AddItem(WhichCombo, "CareersMain.aspx", "Career Portal")
            AddItem(WhichCombo, "OLGeneral.aspx", "E-Offer Letter")
        End If

    End Sub
    ''' <summary>
    ''' Three fixed entries whose values are page addresses carrying a whichtable query argument; no
    ''' blank entry and no selection.
    ''' </summary>
    Public Sub PopJobBoardCodeTypes(WhichCombo As DropDownList)

        'Add job board code table pages into the combo
        ' (Pass in combobox Box.)

        AddItem(WhichCombo, "CodesMonster.aspx?whichtable=MONCITY", "Monster")
        AddItem(WhichCombo, "Codes.aspx?whichtable=DICETT", "Dice")
        AddItem(WhichCombo, "CodesCareerBuilder.aspx?whichtable=CBCY", "CareerBuilder")

    End Sub

    ''' <summary>
    ''' Six fixed security pages for a RadComboBox, values being .aspx file names; no blank entry
    ''' and no selection.
    ''' </summary>
    Public Sub PopSecurityDD(WhichCombo As Telerik.Web.UI.RadComboBox)

        AddItem(WhichCombo, "UserSummary.aspx", "Current User Statistics")
        AddItem(WhichCombo, "GroupMaintenance.aspx", "Groups")
        AddItem(WhichCombo, "LoginHistory.aspx", "Login History")
        AddItem(WhichCombo, "PasswordRules.aspx", "Password Rules")
        AddItem(WhichCombo, "ResetPasswords.aspx", "Reset Passwords")
        AddItem(WhichCombo, "UserMaintenance.aspx", "Users")

    End Sub

    ''' <summary>
    ''' Nine fixed process pages, listed in the order added, with .aspx file names as values.
    ''' </summary>
    Public Sub PopProcessesDD(WhichCombo As Telerik.Web.UI.RadComboBox)

        AddItem(WhichCombo, "CopyCodeTable.aspx", "Copy Code Table")
        AddItem(WhichCombo, "FindPossibleDups.aspx", "Find Possible Duplicates")
        AddItem(WhichCombo, "ImportApps.aspx", "Import Applicants")
        AddItem(WhichCombo, "ImportAppReq.aspx", "Import Applicants/Connected Reqs")
        AddItem(WhichCombo, "ImportCodeTable.aspx", "Import Code Table")
        AddItem(WhichCombo, "ImportReqs.aspx", "Import Requisitions")
        AddItem(WhichCombo, "ImportUsers.aspx", "Import Users")
        AddItem(WhichCombo, "MassDeleteApps.aspx", "Mass Delete Applicants")
        AddItem(WhichCombo, "SkillCatalog.aspx", "Skill Catalog")

    End Sub

    ''' <summary>
    ''' Lists editable code tables for a RadComboBox, each value being the page that edits that
    ''' table. The entries are fixed tables plus applicant, requisition and shared misc fields
    ''' enabled in setup and setupsystem. The item whose code equals TU(SelValue) is marked
    ''' selected, and everything is sorted by text at the end. The method opens and closes its own
    ''' connection.
    ''' </summary>
    Public Sub PopCodeTablesDropDown(WhichCombo As Telerik.Web.UI.RadComboBox, ConString As String, SelValue As String, Memory As String)

        'Add codetables into the dropdown

        Dim MyApp(20) As String
        ' Slot i - 1 holds misc field i, so the 21-slot arrays use indexes 0 to 19 and slot 20
        ' stays empty. MyAll uses only slots 0 to 9.
        Dim MyReq(20) As String
        Dim MyAll(20) As String
        Dim sqlConn As New SqlClient.SqlConnection(ConString)
        sqlConn.Open()
        ' select * is used because the misc column names are built in the loop below. Only the
        ' first setup row is read.
        Dim sqlComm As New SqlClient.SqlCommand("select * from setup", sqlConn)
        Dim reader As SqlClient.SqlDataReader = sqlComm.ExecuteReader()
        If reader.HasRows = True Then
            reader.Read()
            For i1 As Integer = 1 To 20
                ' A misc field is offered only when its caption is nonblank and TU of its type
                ' column is "Y"; And evaluates both tests every time. Example: amisc3caption
                ' "Region" and amisc3type "Y" give MyApp(2) = "Region (Applicant Misc 3)".
                If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "amisc" & i1.ToString & "caption"))) > 0 And TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "amisc" & i1.ToString & "type")) = "Y" Then
                    MyApp(i1 - 1) = Trim(TelneLio.AllCRFunctions.FN(reader, "amisc" & i1.ToString & "caption")) & " (Applicant Misc " & i1.ToString & ")"
                End If
                If Len(Trim(TelneLio.AllCRFunctions.FN(reader, "rmisc" & i1.ToString & "caption"))) > 0 And TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(reader, "rmisc" & i1.ToString & "type")) = "Y" Then
                    MyReq(i1 - 1) = Trim(TelneLio.AllCRFunctions.FN(reader, "rmisc" & i1.ToString & "caption")) & " (Requisition Misc " & i1.ToString & ")"
                End If
            Next
            ' Each fixed entry is marked Selected when TU(SelValue) equals its table code. The
            ' code compared is not always the whichtable in the value: "ST", for instance, points
            ' to AppStatusCodes.aspx.
            Dim NewCombo1 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RANK" Then
                NewCombo1.Selected = True
            End If
            NewCombo1.Value = "Codes.aspx?whichtable=RANK"
            NewCombo1.Text = "Applicant Rankings"
            WhichCombo.Items.Add(NewCombo1)
            Dim NewCombo1A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "ST" Then
                NewCombo1A.Selected = True
            End If
            NewCombo1A.Value = "AppStatusCodes.aspx"
            NewCombo1A.Text = "Applicant Statuses"
            WhichCombo.Items.Add(NewCombo1A)
            Dim NewCombo1AA As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "DG" Then
                NewCombo1AA.Selected = True
            End If
            NewCombo1AA.Value = "Codes.aspx?whichtable=DG"
            NewCombo1AA.Text = "Degrees"
            WhichCombo.Items.Add(NewCombo1AA)
            Dim NewCombo2 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "EE" Then
                NewCombo2.Selected = True
            End If
            NewCombo2.Value = "Codes.aspx?whichtable=EE"
            NewCombo2.Text = "EEO Classes"
            WhichCombo.Items.Add(NewCombo2)
            Dim NewCombo2A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "EMPREFREL" Then
                NewCombo2A.Selected = True
            End If
            NewCombo2A.Value = "Codes.aspx?whichtable=EMPREFREL"
            NewCombo2A.Text = "Employee Referral Relationships"
            WhichCombo.Items.Add(NewCombo2A)
            Dim NewCombo3 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "ET" Then
                NewCombo3.Selected = True
            End If
            NewCombo3.Value = "Codes.aspx?whichtable=ET"
            NewCombo3.Text = "Ethnic Origins"
            WhichCombo.Items.Add(NewCombo3)
            Dim NewCombo4 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "MJ" Then
                NewCombo4.Selected = True
            End If
            NewCombo4.Value = "Codes.aspx?whichtable=MJ"
            NewCombo4.Text = "Majors"
            WhichCombo.Items.Add(NewCombo4)
            Dim NewCombo4A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SECTYPE" Then
                NewCombo4A.Selected = True
            End If
            NewCombo4A.Value = "Codes.aspx?whichtable=SECTYPE"
            NewCombo4A.Text = "Security Clearance Types"
            WhichCombo.Items.Add(NewCombo4A)
            Dim NewCombo4B As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SECAG" Then
                NewCombo4B.Selected = True
            End If
            NewCombo4B.Value = "Codes.aspx?whichtable=SECAG"
            NewCombo4B.Text = "Security Clearance Agencies"
            WhichCombo.Items.Add(NewCombo4B)
            ' Applicant misc entries use whichtable A1 to A20 and are selected by SelValue "A"
            ' plus the field number. Unconfigured fields have Nothing in their slot and are
            ' skipped, since Trim and Len treat Nothing as "".
            For zz As Integer = 1 To 20
                If Len(Trim(MyApp(zz - 1))) > 0 Then
                    Dim NewCombo As New Telerik.Web.UI.RadComboBoxItem
                    If TelneLio.AllCRFunctions.TU(SelValue) = "A" & zz.ToString Then
                        NewCombo.Selected = True
                    End If
                    NewCombo.Value = "Codes.aspx?whichtable=A" & zz.ToString
                    NewCombo.Text = MyApp(zz - 1)
                    WhichCombo.Items.Add(NewCombo)
                End If
            Next
            ' Requisition misc entries follow the same pattern with the "R" prefix.
            For zz As Integer = 1 To 20
                If Len(Trim(MyReq(zz - 1))) > 0 Then
                    Dim NewCombo As New Telerik.Web.UI.RadComboBoxItem
                    If TelneLio.AllCRFunctions.TU(SelValue) = "R" & zz.ToString Then
                        NewCombo.Selected = True
                    End If
                    NewCombo.Value = "Codes.aspx?whichtable=R" & zz.ToString
                    NewCombo.Text = MyReq(zz - 1)
                    WhichCombo.Items.Add(NewCombo)
                End If
            Next
            Dim NewCombo5 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "NT" Then
                NewCombo5.Selected = True
            End If
            NewCombo5.Value = "AppNoteTypeCodes.aspx"
            NewCombo5.Text = "Applicant Note Types"
            WhichCombo.Items.Add(NewCombo5)
            Dim NewCombo5A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "N2" Then
                NewCombo5A.Selected = True
            End If
            NewCombo5A.Value = "ReqNoteTypeCodes.aspx"
            NewCombo5A.Text = "Requisition Note Types"
            WhichCombo.Items.Add(NewCombo5A)
            Dim NewCombo6 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "FA" Then
                NewCombo6.Selected = True
            End If
            NewCombo6.Value = "Codes.aspx?whichtable=FA"
            NewCombo6.Text = "Applicant Attachment Types"
            WhichCombo.Items.Add(NewCombo6)
            Dim NewCombo6A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "FR" Then
                NewCombo6A.Selected = True
            End If
            NewCombo6A.Value = "Codes.aspx?whichtable=FR"
            NewCombo6A.Text = "Requisition Attachment Types"
            WhichCombo.Items.Add(NewCombo6A)
            Dim NewCombo7 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "ORG" Then
                NewCombo7.Selected = True
            End If
            NewCombo7.Value = "CodesOrg.aspx"
            NewCombo7.Text = "Organizations"
            WhichCombo.Items.Add(NewCombo7)
            Dim NewCombo8 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "PD" Then
                NewCombo8.Selected = True
            End If
            NewCombo8.Value = "PDCodes.aspx"
            NewCombo8.Text = "Positions Desired"
            WhichCombo.Items.Add(NewCombo8)
            Dim NewCombo9 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RFC" Then
                NewCombo9.Selected = True
            End If
            NewCombo9.Value = "Codes.aspx?whichtable=RFC"
            NewCombo9.Text = "Referral Categories"
            WhichCombo.Items.Add(NewCombo9)
            Dim NewCombo10 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RF" Then
                NewCombo10.Selected = True
            End If
            NewCombo10.Value = "ReferralCodes.aspx"
            NewCombo10.Text = "Referral Sources"
            WhichCombo.Items.Add(NewCombo10)
            Dim NewComboR1 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RC" Then
                NewComboR1.Selected = True
            End If
            NewComboR1.Value = "ReqCostCodes.aspx"
            NewComboR1.Text = "Requisition Costs"
            WhichCombo.Items.Add(NewComboR1)
            Dim NewCombo11 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RT" Then
                NewCombo11.Selected = True
            End If
            NewCombo11.Value = "Codes.aspx?whichtable=RT"
            NewCombo11.Text = "Requisition Types"
            WhichCombo.Items.Add(NewCombo11)
            Dim NewCombo11A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "FTPT" Then
                NewCombo11A.Selected = True
            End If
            NewCombo11A.Value = "Codes.aspx?whichtable=FTPT"
            NewCombo11A.Text = "Requisition FT/PT"
            WhichCombo.Items.Add(NewCombo11A)
            Dim NewCombo11B As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RFT" Then
                NewCombo11B.Selected = True
            End If
            NewCombo11B.Value = "Codes.aspx?whichtable=RFT"
            NewCombo11B.Text = "Functional Titles"
            WhichCombo.Items.Add(NewCombo11B)
            Dim NewCombo12 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SG" Then
                NewCombo12.Selected = True
            End If
            NewCombo12.Value = "SGCodes.aspx"
            NewCombo12.Text = "Salary Grades"
            WhichCombo.Items.Add(NewCombo12)
            Dim NewCombo12A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "RS" Then
                NewCombo12A.Selected = True
            End If
            NewCombo12A.Value = "ReqStatusCodes.aspx"
            NewCombo12A.Text = "Requisition Statuses"
            WhichCombo.Items.Add(NewCombo12A)
            Dim NewCombo13 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SL" Then
                NewCombo13.Selected = True
            End If
            NewCombo13.Value = "Codes.aspx?whichtable=SL"
            NewCombo13.Text = "Schools"
            WhichCombo.Items.Add(NewCombo13)
            Dim NewCombo13A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SKCAT" Then
                NewCombo13A.Selected = True
            End If
            NewCombo13A.Value = "Codes.aspx?whichtable=SKCAT"
            NewCombo13A.Text = "Skill Categories"
            WhichCombo.Items.Add(NewCombo13A)
            Dim NewCombo14A As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SK" Then
                NewCombo14A.Selected = True
            End If
            NewCombo14A.Value = "SkillCodes.aspx"
            NewCombo14A.Text = "Skills"
            WhichCombo.Items.Add(NewCombo14A)
            Dim NewCombo14 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "SC" Then
                NewCombo14.Selected = True
            End If
            NewCombo14.Value = "Codes.aspx?whichtable=SC"
            NewCombo14.Text = "States"
            WhichCombo.Items.Add(NewCombo14)
            Dim NewCombo15 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "CY" Then
                NewCombo15.Selected = True
            End If
            NewCombo15.Value = "Codes.aspx?whichtable=CY"
            NewCombo15.Text = "Countries"
            WhichCombo.Items.Add(NewCombo15)
            Dim NewCombo16 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "WO" Then
                NewCombo16.Selected = True
            End If
            NewCombo16.Value = "Codes.aspx?whichtable=WO"
            NewCombo16.Text = "Requisition Reasons"
            WhichCombo.Items.Add(NewCombo16)
            Dim NewCombo17 As New Telerik.Web.UI.RadComboBoxItem
            If TelneLio.AllCRFunctions.TU(SelValue) = "USWS" Then
                NewCombo17.Selected = True
            End If
            NewCombo17.Value = "Codes.aspx?whichtable=USWS"
            NewCombo17.Text = "US Work Statuses"
            WhichCombo.Items.Add(NewCombo17)
            ' This extra entry appears only when ReadMemory(Memory, 73) and ReadMemory(Memory, 74)
            ' both give "Y" after TU.
            If TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.ReadMemory(Memory, 73)) = "Y" And TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.ReadMemory(Memory, 74)) = "Y" Then
                Dim NewComboDICE As New Telerik.Web.UI.RadComboBoxItem
                If TelneLio.AllCRFunctions.TU(SelValue) = "DICETT" Then
                    NewComboDICE.Selected = True
                End If
                NewComboDICE.Value = "Codes.aspx?whichtable=DICETT"
                NewComboDICE.Text = "Dice Tax Term"
                WhichCombo.Items.Add(NewComboDICE)
            End If
        End If
        ' Closed before the setupsystem command, which runs on the same connection and needs it
        ' free of open readers.
        reader.Close()
        ' Here the caption is the armiscN column itself, paired with armiscNtype. This block sits
        ' outside the setup HasRows test, so these entries are added even when setup has no rows.
        Dim sqlCommA As New SqlClient.SqlCommand("select armisc1type,armisc2type,armisc3type,armisc4type,armisc5type,armisc6type,armisc7type,armisc8type,armisc9type,armisc10type," & _
                                                 "armisc1,armisc2,armisc3,armisc4,armisc5,armisc6,armisc7,armisc8,armisc9,armisc10 from setupsystem", sqlConn)
        Dim readerA As SqlClient.SqlDataReader = sqlCommA.ExecuteReader()
        If readerA.HasRows = True Then
            readerA.Read()
            For i1 As Integer = 1 To 10
                ' Example: armisc2 "Location" with armisc2type "Y" gives MyAll(1) = "Location
                ' (Applicant/Req Misc 2)", value whichtable AR2.
                If Len(Trim(TelneLio.AllCRFunctions.FN(readerA, "armisc" & i1.ToString))) > 0 And TelneLio.AllCRFunctions.TU(TelneLio.AllCRFunctions.FN(readerA, "armisc" & i1.ToString & "type")) = "Y" Then
                    MyAll(i1 - 1) = Trim(TelneLio.AllCRFunctions.FN(readerA, "armisc" & i1.ToString)) & " (Applicant/Req Misc " & i1.ToString & ")"
                End If
            Next
            For zz As Integer = 1 To 10
                If Len(Trim(MyAll(zz - 1))) > 0 Then
                    Dim NewCombo1B As New Telerik.Web.UI.RadComboBoxItem
                    If TelneLio.AllCRFunctions.TU(SelValue) = "AR" & zz.ToString Then
                        NewCombo1B.Selected = True
                    End If
                    NewCombo1B.Value = "Codes.aspx?whichtable=AR" & zz.ToString
                    NewCombo1B.Text = MyAll(zz - 1)
                    WhichCombo.Items.Add(NewCombo1B)
                End If
            Next
        End If
        readerA.Close()
        sqlConn.Close()
        ' After every item is in, the Telerik combo sorts them ascending by text. Insertion order
        ' therefore does not affect display, and misc entries interleave with fixed ones; each
        ' item's Selected flag moves with it.
        WhichCombo.Sort = Telerik.Web.UI.RadComboBoxSort.Ascending
        WhichCombo.SortItems()

    End Sub

    ''' <summary>
    ''' Page Builder pages in the order added. Applicant pages come first, then requisition pages,
    ''' then the rest, divided by two separator entries with empty values. No sorting or selection
    ''' is applied.
    ''' </summary>
    Public Sub PopPBTypes(WhichCombo As Telerik.Web.UI.RadComboBox)

        'Add Page Builder page types into the combo

        AddItem(WhichCombo, "PBAppQuestions.aspx", "Applicant-Application Questions")
        AddItem(WhichCombo, "PageBuilderInbox.aspx", "Applicant-Inbox")
        AddItem(WhichCombo, "PBInviteQuestions.aspx", "Applicant-Interview Evaluation Form")
        AddItem(WhichCombo, "PageBuilderAppMisc.aspx", "Applicant-Miscellaneous")
        AddItem(WhichCombo, "NHPSetup.aspx", "Applicant-Onboarding Process")
        AddItem(WhichCombo, "PBOfferQuestions.aspx", "Applicant-Offer Approval Form")
        AddItem(WhichCombo, "PBAppPopup.aspx", "Applicant-Applicant Popup")
        AddItem(WhichCombo, "PageBuilderRefQA.aspx", "Applicant-Reference Questions")
        AddItem(WhichCombo, "PBAppTaskTypes.aspx", "Applicant-Tasks")
        AddItem(WhichCombo, "", "----------------------------------")
        AddItem(WhichCombo, "PBCreateReqMain.aspx", "Requisition-Create Req Form")
        AddItem(WhichCombo, "PageBuilderReqMisc.aspx", "Requisition-Miscellaneous")
        AddItem(WhichCombo, "PBPrintReqEdit.aspx", "Requisition-Print Req Form")
        AddItem(WhichCombo, "PageBuilderReqList.aspx", "Requisition-Requisition List")
        AddItem(WhichCombo, "PBReqPopup.aspx", "Requisition-Requisition Popup")
        AddItem(WhichCombo, "PageBuilderReqQuestions.aspx", "Requisition-Requisition Questions")
        AddItem(WhichCombo, "", "----------------------------------")
        AddItem(WhichCombo, "PBAlerts.aspx", "Alerts")
        AddItem(WhichCombo, "Correspondence.aspx", "Correspondence Templates")

    End Sub

    ''' <summary>
    ''' Fixed link setup pages, with a separator after the first entry. HA (compared after TU)
    ''' decides only which setup page the "Advanced Applicant Import" entry points to: HASetup.aspx
    ''' for "Y", otherwise SVSetup.aspx.
    ''' </summary>
    Public Sub PopLinkDD(WhichCombo As Telerik.Web.UI.RadComboBox, HA As String)

        'Add links into the dropdown

        AddItem(WhichCombo, "Links.aspx", "Custom Links")
        AddItem(WhichCombo, "", "----------------------------------")
        AddItem(WhichCombo, "MIPSetup.aspx", "Abila")
        AddItem(WhichCombo, "AccessPISetup.aspx", "AccessPI")
        AddItem(WhichCombo, "LinkADP.aspx", "ADP")
        If TelneLio.AllCRFunctions.TU(HA) = "Y" Then
            AddItem(WhichCombo, "HASetup.aspx", "Advanced Applicant Import")
        Else
            AddItem(WhichCombo, "SVSetup.aspx", "Advanced Applicant Import")
        End If
        AddItem(WhichCombo, "LinkCostpoint.aspx", "Deltek Costpoint")
        AddItem(WhichCombo, "LinkGCS.aspx", "Deltek GCS Premier")
        AddItem(WhichCombo, "LinkVision.aspx", "Deltek Vision")
        AddItem(WhichCombo, "LinkEBI.aspx", "EBI Background Screening")
        AddItem(WhichCombo, "GallupSetup.aspx", "Gallup")
        AddItem(WhichCombo, "GPSetup.aspx", "Microsoft Dynamics GP")
        AddItem(WhichCombo, "LinkHROffice.aspx", "HR Office")
        AddItem(WhichCombo, "LinkHRXML.aspx", "HR-XML")
        AddItem(WhichCombo, "JDESetup.aspx", "JD Edwards")
        AddItem(WhichCombo, "LawsonSetup.aspx", "Lawson")
        AddItem(WhichCombo, "LinkNetSuite.aspx", "NetSuite")
        AddItem(WhichCombo, "PaychexSetup.aspx", "Paychex")
        AddItem(WhichCombo, "LinkAbra.aspx", "Sage HRMS")
        AddItem(WhichCombo, "UBSSetup.aspx", "Universal Background Screening")

    End Sub

#End Region

End Module
End Namespace
