' Fills Web Forms ListBox and DropDownList controls with selectable items, either from fixed
' code/text pairs or from rows of the codetables and login tables read over a caller-supplied
' SqlConnection. Each method first puts an empty-valued item at the top, appends the entries in
' display order, then selects the first item or clears the selection. The database methods need
' the connection already open. They read the rows through a reader and close it before returning,
' leaving the connection open for the caller. The two "WithInactive" fillers place rows flagged
' inactive after the active ones, under a separator heading.
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Data.SqlClient
Imports System.Web.UI

Partial Public Class AllCRFunctions

#Region "Populate List Functions"
    ''' <summary>
    ''' Builds a ListBox of application statuses filtered by the caller's role flags. Each 'ST' row
    ''' carries a role code in n1, and the row is kept only when a flag matching that code is "Y".
    ''' Codes 1, 3, 5 and 7 admit the row when IsRecruiter is "Y"; codes 2, 3, 6 and 7 when IsHM is;
    ''' codes 4, 5, 6 and 7 when IsEval is. Any other n1 value drops the row.
    ''' </summary>
    Public Shared Sub PopAppStatusListWithInactive(ByVal Whichlist As ListBox, ByRef con As SqlConnection, ByVal IsRecruiter As String, ByVal IsHM As String, ByVal IsEval As String, ByVal IsOverall As Boolean)
        ' The blank entry is added first so it stays at the top; every later item, including the
        ' inactive heading, is appended after it.
        Whichlist.Items.Add("")
        Dim cmd As SqlCommand
        ' With IsOverall set, only status rows whose c1 column is 'Y' are read; otherwise all 'ST'
        ' rows are read.
        If IsOverall = True Then
            cmd = New SqlCommand("select code,descr,n1,c1,inactive from codetables where wtable='ST' and c1='Y' order by isnull(inactive,'N'),descr", con)
        Else
            cmd = New SqlCommand("select code,descr,n1,c1,inactive from codetables where wtable='ST' order by isnull(inactive,'N'),descr", con)
        End If
        ' ExecuteReader needs the connection already open; the reader is closed below before any
        ' items are added to the control.
        Dim customers As SqlDataReader = cmd.ExecuteReader()
        Dim NumInactive = 0

        ' Rows are re-sorted here, so the SQL order by does not decide display order. Keys are the
        ' inactive flag, a dash, then descr, compared ordinally: "-" sorts before "N" and "N"
        ' before "Y". Rows with an empty flag therefore come first, then "N" rows, and "Y" rows
        ' come last. Within a group, descr sorts by character code, so uppercase letters come
        ' before lowercase.
        Dim SortList As New SortedList(StringComparer.Ordinal)
        ' An empty result skips the loop; SortList then stays empty and only the blank entry
        ' remains in the control.
        If customers.HasRows Then
            While customers.Read()
                ' n1 is compared as text, so each code is tested in both its plain and its
                ' two-decimal form, for example "3" and "3.00".
                Dim n1 = TU(FN(customers, "n1"))
                If n1 = "1" Then
                    If TU(IsRecruiter) = "Y" Then
                        ' The Contains check guards SortedList.Add, which throws on a duplicate
                        ' key. Two rows with the same descr and inactive flag produce a single
                        ' item that keeps the first row's code.
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "1.00" Then
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "2" Then
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "2.00" Then
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "3" Then
                    ' A code shared by two roles can pass both checks for the same row; the second
                    ' Contains test stops the row from being added twice.
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "3.00" Then
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "4" Then
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "4.00" Then
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "5" Then
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "5.00" Then
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "6" Then
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "6.00" Then
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "7" Then
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    ' Code 7 accepts the row when any of the three flags is "Y".
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                ElseIf n1 = "7.00" Then
                    If TU(IsRecruiter) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsHM) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                    If TU(IsEval) = "Y" Then
                        If Not SortList.Contains(FN(customers, "inactive") & "-" & FN(customers, "descr")) Then
                            SortList.Add(FN(customers, "inactive") & "-" & FN(customers, "descr"), Trim(FN(customers, "code")))
                        End If
                    End If
                End If
            End While
        End If
        ' Closed before the control is filled; the caller's connection stays open for its next
        ' command.
        customers.Close()

        If SortList.Keys.Count > 0 Then ' added condition so don't bomb when no records exist
            For Each itm As DictionaryEntry In SortList
                ' Only keys starting with "Y-" count as inactive. The heading is inserted once,
                ' just before the first such key, and it has an empty value. Because sorting puts
                ' all "Y-" keys last, everything after the heading is inactive.
                If Left(itm.Key, 2) = "Y-" Then
                    If NumInactive = 0 Then
                        AddItemtoList(Whichlist, "", "----------- Inactive -----------")
                    End If
                    NumInactive = NumInactive + 1
                End If
                ' The display text is the part of the key after its first dash, which is descr.
                ' Example: key "Y-Offer Declined" gives InStr 2, so Mid starts at 3 and yields
                ' "Offer Declined". An empty flag gives "-Screened", InStr 1, and the text
                ' "Screened". The length of 10000 only caps how much text is taken.
                AddItemtoList(Whichlist, TU(itm.Value), Trim(Mid(itm.Key, InStr(itm.Key, "-") + 1, 10000)))
            Next
        End If
        ' Unlike the other fillers, this one leaves nothing selected rather than selecting the
        ' blank entry.
        Whichlist.ClearSelection()
    End Sub
    ''' <summary>
    ''' Here display order comes straight from the SQL. isnull(inactive,'N') sorts null and 'N' rows
    ''' ahead of 'Y' rows, then orders by descr, so the heading check below depends on inactive rows
    ''' arriving last.
    ''' </summary>
    Public Shared Sub PopListWithInactive(ByVal WhichCombo As ListBox, ByVal WhichTable As String, ByRef con As SqlConnection)
        WhichCombo.Items.Add("")
        Dim cmd As New SqlCommand("select code,descr,inactive from codetables where wtable=@wtable order by isnull(inactive,'N'),descr", con)
        ' A Nothing table name is replaced by an empty string before it is bound.
        cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        Dim customers As SqlDataReader = cmd.ExecuteReader()
        Dim NumInactive = 0
        If customers.HasRows Then
            While customers.Read()
                ' The first inactive row triggers the separator heading; NumInactive is used only
                ' to tell whether the heading has been added yet.
                If TU(FN(customers, "inactive")) = "Y" Then
                    If NumInactive = 0 Then
                        AddItemtoList(WhichCombo, "", "----------- Inactive -----------")
                    End If
                    NumInactive = NumInactive + 1
                End If
                Dim Item As ListItem = New ListItem
                Item.Value = TU(FN(customers, "code"))
                Item.Text = FN(customers, "descr")
                WhichCombo.Items.Add(Item)
            End While
        End If
        customers.Close()
        ' Selects the blank entry added at the top.
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Lists only active codes. Rows with inactive 'Y' are excluded, and isnull makes a null
    ''' inactive count as active, so no inactive heading is needed.
    ''' </summary>
    Public Shared Sub PopListCon(ByVal WhichCombo As ListBox, ByVal WhichTable As String, ByRef con As SqlConnection)
        WhichCombo.Items.Add("")
        Dim cmd As New SqlCommand("select code,descr from codetables where wtable=@wtable and isnull(inactive,'')<>'Y' order by descr", con)
        cmd.Parameters.AddWithValue("@wtable", If(WhichTable, ""))
        Dim customers As SqlDataReader = cmd.ExecuteReader()
        If customers.HasRows Then
            While customers.Read()
                Dim Item As ListItem = New ListItem
                Item.Value = TU(FN(customers, "code"))
                Item.Text = FN(customers, "descr")
                WhichCombo.Items.Add(Item)
            End While
        End If
        customers.Close()
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' The stored values are the single letters; the leading blank lets the control start with no
    ''' answer chosen.
    ''' </summary>
    Public Shared Sub PopYesNo(ByVal WhichCombo As DropDownList)
        AddItemtoCombo(WhichCombo, "", "")
        AddItemtoCombo(WhichCombo, "N", "No")
        AddItemtoCombo(WhichCombo, "Y", "Yes")
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Same entries as the plain overload, plus an "X" entry for Info Withheld appended last.
    ''' </summary>
    Public Shared Sub PopYesNo(ByVal WhichCombo As DropDownList, ByVal InfoWithheld As Boolean)
        AddItemtoCombo(WhichCombo, "", "")
        AddItemtoCombo(WhichCombo, "N", "No")
        AddItemtoCombo(WhichCombo, "Y", "Yes")
        AddItemtoCombo(WhichCombo, "X", "Info Withheld")
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Fixed options that reuse the "X" code for Info Withheld, as in PopYesNo.
    ''' </summary>
    Public Shared Sub PopGender(ByVal WhichCombo As DropDownList)
        AddItemtoCombo(WhichCombo, "", "")
        AddItemtoCombo(WhichCombo, "M", "Male")
        AddItemtoCombo(WhichCombo, "F", "Female")
        AddItemtoCombo(WhichCombo, "X", "Info Withheld")
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' WhichType picks the user filter: "R" for recruiter='Y', "H" for hiringmanager='Y', "B" for
    ''' either, "A" for all users, and any other value is treated as a logingroup name. Every query
    ''' skips the ADMIN userid, compared after upper and rtrim so case and trailing spaces don't
    ''' matter. Every query also skips users whose disabled flag is 'Y', and a null flag counts as
    ''' enabled.
    ''' </summary>
    Public Shared Sub PopUserCombo(ByVal WhichCombo As DropDownList, ByVal WhichType As String, ByRef con As SqlConnection)
        WhichCombo.Items.Add("")
        Dim cmd As SqlCommand
        If TU(WhichType) = "R" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "H" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "B" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "A" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        Else ' using the user group
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and logingroup=@logingroup and isnull(disabled,'')<>'Y' order by username", con)
            ' Only the group branch takes a parameter. The value is bound as returned by TU, with
            ' a Nothing result replaced by an empty string.
            cmd.Parameters.AddWithValue("@logingroup", If(TU(WhichType), ""))
        End If

        Dim customers As SqlDataReader = cmd.ExecuteReader()
        If customers.HasRows Then
            While customers.Read()
                ' userid becomes the item value and username the text, in the username order the
                ' query returns.
                AddItemtoCombo(WhichCombo, TU(FN(customers, "userid")), FN(customers, "username"))
            End While
        End If
        customers.Close()
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' WithAllUsers only changes the blank entry's text to "All Users"; its value stays empty
    ''' either way. This overload has no logingroup branch, and "S" applies the same hiringmanager
    ''' filter as "H".
    ''' </summary>
    Public Shared Sub PopUserCombo(ByVal WhichCombo As DropDownList, ByVal WhichType As String, ByRef con As SqlConnection, ByVal WithAllUsers As Boolean)
        If WithAllUsers Then
            AddItemtoCombo(WhichCombo, "", "All Users")
        Else
            AddItemtoCombo(WhichCombo, "", "")
        End If
        Dim cmd As SqlCommand
        If TU(WhichType) = "R" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "H" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "S" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "B" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "A" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        End If

        Dim customers As SqlDataReader = cmd.ExecuteReader()
        If customers.HasRows Then
            While customers.Read()
                AddItemtoCombo(WhichCombo, TU(FN(customers, "userid")), FN(customers, "username"))
            End While
        End If
        customers.Close()
        WhichCombo.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' ListBox counterpart of the first PopUserCombo overload; it accepts "R", "H", "B" and "A" but
    ''' not a logingroup name.
    ''' </summary>
    Public Shared Sub PopUserList(ByVal WhichCombo As ListBox, ByVal WhichType As String, ByRef con As SqlConnection)
        WhichCombo.Items.Add("")
        Dim cmd As SqlCommand
        If TU(WhichType) = "R" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "H" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "B" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "A" Then
            cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        End If

        Dim customers As SqlDataReader = cmd.ExecuteReader()
        If customers.HasRows Then
            While customers.Read()
                Dim Item As ListItem = New ListItem
                Item.Value = TU(FN(customers, "userid"))
                Item.Text = FN(customers, "username")
                WhichCombo.Items.Add(Item)
            End While
        End If
        customers.Close()
        ' Any exception raised while selecting the first item is caught and ignored, so the method
        ' returns normally with whatever items were added.
        Try
            WhichCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
