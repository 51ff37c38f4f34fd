' Builds and runs parameterized insert, update, delete, count and single-value select statements
' against SQL Server tables whose table and column names arrive as strings. Most data-changing
' operations come in pairs: a connection-string overload opens a connection, calls the
' SqlConnection overload that builds the SQL from parallel field and value arrays, then closes it.
' Values travel as parameters named "@" plus the field name, so a name may appear only once per
' statement. InsertUpdateTable chains RowExists with either the insert-with-seq path or the update
' path. Most methods report a failed command by returning False with a message in a ByRef string
' rather than by throwing.
Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class CRSQLFunctions

    ''' <summary>
    ''' Inserts or updates a row. The key column and key value decide which path runs. The insert
    ''' path returns the new seq through pSeq, and the update path leaves pSeq untouched. pKeyValue
    ''' is only read here. On the update path the key is not added to the where clause. With
    ''' pWhereFields and pWhereValues left as Nothing, the update has no where clause and changes
    ''' every row. Example: key "seq" and value "12" with an existing row 12 leads to UpdateTable
    ''' with whatever where arrays were passed.
    ''' </summary>
    Public Shared Function InsertUpdateTable(ByVal pConnectionString As String, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByVal pKey As String, ByRef pKeyValue As String, ByRef pSeq As Integer, ByRef pErrorMessage As String, Optional ByVal pWhereFields() As String = Nothing, Optional ByVal pWhereValues() As String = Nothing, Optional ByVal pWhere As String = "") As Boolean


        pErrorMessage = ""
        ' The counts are checked before the connection opens, so a mismatch never reaches the
        ' database. InsertToTableGetSeq does no such check of its own.
        If Not (pFields.Count = pValues.Count) Then
            pErrorMessage = "InsertTable error: Number of fields must match number of values."
            Return False
        End If

        'check if not exist then insert, otherwise update
        Dim con As New SqlConnection(pConnectionString)
        ' One open connection serves both the existence check and the write that follows it.
        con.Open()
        ' pWhere is passed only to the insert, and the where arrays only to the update.
        If Not RowExists(pTable, pKey, pKeyValue, con) Then
            InsertUpdateTable = InsertToTableGetSeq(con, pTable, pFields, pValues, pSeq, pErrorMessage, pWhere)
        Else
            InsertUpdateTable = UpdateTable(con, pTable, pFields, pValues, pErrorMessage, pWhereFields, pWhereValues)
        End If
        con.Close()
        Return InsertUpdateTable
    End Function

    ''' <summary>
    ''' Returns True when at least one row has pKey equal to pKeyValue. The caller supplies an
    ''' already open connection, and this method leaves it open.
    ''' </summary>
    Public Shared Function RowExists(ByVal pTable As String, ByVal pKey As String, ByVal pKeyValue As String, ByVal pCon As SqlConnection) As Boolean
        Dim tExists As Boolean
        Dim sc As New SqlCommand
        With sc
            .Connection = pCon
            .CommandType = CommandType.Text
            ' The table and key column names are spliced into the text, and only the compared
            ' value is a parameter.
            .CommandText = "select " & pKey & " from " & pTable & " where " & pKey & "= @pKeyValue"
            .Parameters.AddWithValue("@pKeyValue", pKeyValue)
        End With
        Try
            Dim dr As SqlDataReader = sc.ExecuteReader
            ' HasRows tests only for presence, and no row is read.
            If dr.HasRows Then
                tExists = True
            Else
                tExists = False
            End If
            dr.Close()
            Return tExists
        Catch ex As Exception
            ' A failed query is passed on: False would send the caller down the insert path.
            Throw
        End Try
    End Function

    Public Shared Function InsertToTableGetSeq(ByVal pConn As SqlConnection, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pSeq As Integer, ByRef pErrorMessage As String, Optional ByVal pWhere As String = "") As Boolean
        'Inserts the given values into the given table in the table's associated fields.  i.e. Table: Employee, Fields(First,Last), Values(Sasha,Smith)
        Dim tFields As String = ""
        Dim tParams As String = ""
        Dim tValues As String = ""

        pErrorMessage = ""

        Dim tStr As String
        ' Joins the names into a comma list and a matching "@"-prefixed parameter list, with no
        ' trailing comma.
        For count As Integer = 0 To (pFields.Count - 1)
            tFields = tFields & pFields(count)
            tParams = tParams & "@" & pFields(count)
            If count < pFields.Count - 1 Then
                tFields = tFields & ","
                tParams = tParams & ","
            End If
        Next

        tStr = String.Empty
        tStr = "insert " & pTable & "(" & tFields & ")" & "values(" & tParams & ")"
        ' pWhere is appended verbatim after the values list.
        If pWhere <> "" Then tStr = tStr & " where " & pWhere
        ' @@IDENTITY holds the last identity value generated on this connection, so the select
        ' reads back the row just inserted.
        tStr += "; select seq from " & pTable & " where seq=@@IDENTITY"

        Using sc As New SqlCommand
            With sc
                .Connection = pConn
                .CommandType = CommandType.Text
                .CommandText = tStr
                For count As Integer = 0 To (pFields.Count - 1)
                    ' A pValues array shorter than pFields raises here, outside the Try, so the
                    ' exception reaches the caller.
                    .Parameters.AddWithValue("@" & pFields(count), pValues(count))
                Next
            End With
            Try
                Dim dr As SqlDataReader = sc.ExecuteReader
                ' When no row matches, pSeq becomes 0 and the method still returns True.
                If dr.HasRows Then
                    dr.Read()
                    ' The column value is converted to Integer implicitly, which Option Strict Off
                    ' allows.
                    pSeq = dr("seq")
                Else
                    pSeq = 0
                End If
                dr.Close()
            Catch ex As Exception
                ' Any SQL error becomes False plus the message, and pSeq keeps its incoming value.
                pErrorMessage = ex.Message.ToString
                Return False
            End Try
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the SqlConnection overload. It closes the
    ''' connection on both the success and the failure branch and passes the result through.
    ''' </summary>
    Public Shared Function InsertToTable(ByVal pConnectionString As String, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pErrorMessage As String, Optional ByVal pWhere As String = "") As Boolean
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        If Not InsertToTable(con, pTable, pFields, pValues, pErrorMessage, pWhere) Then
            con.Close()
            Return False
        Else
            con.Close()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the same statement as InsertToTableGetSeq without the seq readback. It checks the
    ''' array counts itself first.
    ''' </summary>
    Public Shared Function InsertToTable(ByVal pConn As SqlConnection, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pErrorMessage As String, Optional ByVal pWhere As String = "") As Boolean
        'Inserts the given values into the given table in the table's associated fields.  i.e. Table: Employee, Fields(First,Last), Values(Sasha,Smith)
        Dim tFields As String = ""
        Dim tParams As String = ""
        Dim tValues As String = ""

        pErrorMessage = ""

        If Not (pFields.Count = pValues.Count) Then
            pErrorMessage = "InsertTable error: Number of fields must match number of values."
            Return False
        End If

        Dim tStr As String
        ' Example: fields (First,Last) give "First,Last" and "@First,@Last".
        For count As Integer = 0 To (pFields.Count - 1)
            tFields = tFields & pFields(count)
            tParams = tParams & "@" & pFields(count)
            If count < pFields.Count - 1 Then
                tFields = tFields & ","
                tParams = tParams & ","
            End If
        Next

        tStr = String.Empty
        tStr = "insert " & pTable & "(" & tFields & ")" & "values(" & tParams & ")"
        If pWhere <> "" Then tStr = tStr & " where " & pWhere

        Using sc As New SqlCommand
            With sc
                .Connection = pConn
                .CommandType = CommandType.Text
                .CommandText = tStr
                For count As Integer = 0 To (pFields.Count - 1)
                    .Parameters.AddWithValue("@" & pFields(count), pValues(count))
                Next
            End With
            Try
                ' The affected-row count is ignored, so True means only that no exception
                ' occurred.
                sc.ExecuteNonQuery()
            Catch ex As Exception
                pErrorMessage = ex.Message.ToString
                Return False
            End Try
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Connection-owning wrapper: it opens, delegates to the SqlConnection overload, and closes on
    ''' either outcome.
    ''' </summary>
    Public Shared Function UpdateTable(ByVal pConnectionString As String, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pErrorMessage As String, ByVal pWhereFields() As String, ByVal pWhereValues() As String) As Boolean
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        If Not UpdateTable(con, pTable, pFields, pValues, pErrorMessage, pWhereFields, pWhereValues) Then
            con.Close()
            Return False
        Else
            con.Close()
            Return True
        End If
    End Function

    Public Shared Function UpdateTable(ByVal pConn As SqlConnection, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pErrorMessage As String, ByVal pWhereFields() As String, ByVal pWhereValues() As String) As Boolean
        'upates the given values into the given table in the table's associated fields. 
        Dim tfieldList As String = ""

        pErrorMessage = ""

        If Not (pFields.Count = pValues.Count) Then
            pErrorMessage = "UpdateTable error: Number of fields must match number of values."
            Return False
        End If

        ' The where counts are compared only when both where arrays are supplied.
        If Not IsNothing(pWhereFields) AndAlso Not IsNothing(pWhereValues) Then
            If Not (pWhereFields.Count = pWhereValues.Count) Then
                pErrorMessage = "UpdateTable error: Number of where fields must match number of whre values."
                Return False
            End If
        End If

        Dim tStr As String
        For count As Integer = 0 To (pFields.Count - 1)
            tfieldList = tfieldList & pFields(count) & "=@" & pFields(count)
            If count < pFields.Count - 1 Then
                tfieldList = tfieldList & ","
            End If
        Next

        tStr = String.Empty
        tStr = "update " & pTable & " set " & tfieldList
        ' A where clause is built only when both where arrays are non-Nothing. If either is
        ' missing, the update applies to every row.
        If Not IsNothing(pWhereFields) And Not IsNothing(pWhereValues) Then
            tfieldList = ""
            If Not IsNothing(pWhereFields) Then
                For count As Integer = 0 To (pWhereFields.Count - 1)
                    tfieldList = tfieldList & pWhereFields(count) & "=@" & pWhereFields(count)
                    If count < pWhereFields.Count - 1 Then
                        tfieldList = tfieldList & " and "
                    End If
                Next
                tStr = tStr & " where " & tfieldList
            End If
        End If

        Using sc As New SqlCommand
            With sc
                .Connection = pConn
                .CommandType = CommandType.Text
                .CommandText = tStr
                For count As Integer = 0 To (pFields.Count - 1)
                    .Parameters.AddWithValue("@" & pFields(count), pValues(count))
                Next
                ' The where parameters are added after the set parameters, under the same
                ' "@"-plus-name scheme.
                If Not IsNothing(pWhereFields) And Not IsNothing(pWhereValues) Then
                    For count As Integer = 0 To (pWhereFields.Count - 1)
                        .Parameters.AddWithValue("@" & pWhereFields(count), pWhereValues(count))
                    Next
                End If
            End With
            Try
                ' An update that matches no rows still returns True, unlike DeleteFromTable.
                sc.ExecuteNonQuery()
            Catch ex As Exception
                pErrorMessage = ex.Message.ToString
                Return False
            End Try
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Connection-owning wrapper around the SqlConnection overload. It closes the connection on
    ''' either outcome.
    ''' </summary>
    Public Shared Function DeleteFromTable(ByVal pConnectionString As String, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pErrorMessage As String) As Boolean
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        If Not DeleteFromTable(con, pTable, pFields, pValues, pErrorMessage) Then
            con.Close()
            Return False
        Else
            con.Close()
            Return True
        End If
    End Function

    Public Shared Function DeleteFromTable(ByVal pConn As SqlConnection, ByVal pTable As String, ByVal pFields() As String, ByVal pValues() As String, ByRef pErrorMessage As String) As Boolean
        'deltes from given table any field/value matching row.  i.e. Table: Employee, Fields(First,Last), Values(Sasha,Smith)
        Dim tfieldList As String = ""

        pErrorMessage = ""

        If Not (pFields.Count = pValues.Count) Then
            pErrorMessage = "Delete Table error: Number of fields must match number of values."
            Return False
        End If

        Dim tStr As String
        For count As Integer = 0 To (pFields.Count - 1)
            tfieldList = tfieldList & pFields(count) & "=@" & pFields(count)
            If count < pFields.Count - 1 Then
                tfieldList = tfieldList & " and "
            End If
        Next

        tStr = String.Empty
        tStr = "delete from " & pTable & " where " & tfieldList
        Using sc As New SqlCommand
            With sc
                .Connection = pConn
                .CommandType = CommandType.Text
                .CommandText = tStr
                For count As Integer = 0 To (pFields.Count - 1)
                    .Parameters.AddWithValue("@" & pFields(count), pValues(count))
                Next
            End With
            Try
                Dim ir As Integer = sc.ExecuteNonQuery()
                ' Zero deleted rows returns False with an empty pErrorMessage, which lets callers
                ' tell "nothing matched" from an error.
                If ir > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                pErrorMessage = ex.Message.ToString
                ' A foreign-key conflict is reworded into a user-facing message, and every other
                ' error text passes through unchanged.
                If pErrorMessage.IndexOf("DELETE statement conflicted with the REFERENCE constraint") >= 0 Then
                    pErrorMessage = "The form cannot be deleted at this time as it is in use by an applicant."
                End If
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the row count as an Object holding an Integer, or -1 with a message when the query
    ''' throws. pErrorMessage is not cleared on success.
    ''' </summary>
    Public Shared Function CountRowsInTable(ByVal pConnectionString As String, ByVal pTable As String, ByRef pErrorMessage As String) As Object
        Dim tCnt As Integer
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        Using cmd As New SqlCommand
            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = "select COUNT(*) from " & pTable

            End With
            Try
                ' The scalar result is converted to Integer implicitly.
                tCnt = cmd.ExecuteScalar
            Catch ex As Exception
                pErrorMessage = ex.Message.ToString
                ' -1 can signal failure because a count is never negative.
                Return -1
            End Try
        End Using
        con.Close()
        Return tCnt

    End Function

    ''' <summary>
    ''' Returns the first row's pField as a string, or "" when there are no rows or the value is
    ''' DBNull. The filter applies only when both pFilter and pFilterValue are non-empty; otherwise
    ''' the first row of the whole table is read, in whatever order the server returns rows.
    ''' Exceptions are not caught here. pCon must already be open, and it is only read despite being
    ''' passed ByRef.
    ''' </summary>
    Public Shared Function SelectFieldFromTableUsingFilter(ByVal pField As String, ByVal pTable As String, ByRef pCon As SqlConnection, Optional ByVal pFilter As String = "", Optional ByVal pFilterValue As String = "") As String
        Dim tStr As String = ""
        Dim sc As SqlCommand

        If pFilter <> "" AndAlso pFilterValue <> "" Then
            ' The filter column name doubles as the parameter name.
            sc = New SqlCommand("select " & pField & " from " & pTable & " where " & pFilter & "=@" & pFilter)
            sc.Parameters.AddWithValue("@" & pFilter, pFilterValue)
        Else
            sc = New SqlCommand("select " & pField & " from " & pTable)
        End If
        With sc
            .Connection = pCon
            .CommandType = CommandType.Text
        End With
        Dim dr As SqlDataReader = sc.ExecuteReader
        If dr.HasRows Then
            dr.Read()
            If IsDBNull(dr(pField)) Then
                tStr = ""
            Else
                ' The column value is converted to String implicitly.
                tStr = dr(pField)
            End If
        End If
        dr.Close()
        Return tStr
    End Function

End Class
