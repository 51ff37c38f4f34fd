Imports System.IO
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

' One test at a time: tests share the machine-wide registry (CSKey), and Mono's test host has
' crashed when many test classes start at once.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a new database on the SQL Server stand-in for each caller, the CSKey of
''' the registry, and the mail the SMTP server received. run.sh starts the stand-ins and sets the
''' CR_* variables.
''' </summary>
Public Module TestEnv
    Public ReadOnly SqlPort As String = If(Environment.GetEnvironmentVariable("CR_SQL_PORT"), "1433")
    Public ReadOnly SmtpPort As String = If(Environment.GetEnvironmentVariable("CR_SMTP_PORT"), "2525")
    Public ReadOnly HttpPort As String = If(Environment.GetEnvironmentVariable("CR_HTTP_PORT"), "8089")
    Public ReadOnly MailDir As String = If(Environment.GetEnvironmentVariable("CR_MAIL_DIR"), Path.Combine(Path.GetTempPath(), "crmail"))
    Public Const CSKey As String = "TestKey-0123456789abcdef"

    ''' <summary>The connection string of a new database (CREATE DATABASE makes it from the schema).</summary>
    Public Function NewDatabase() As String
        Dim name = "t" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Exec(ServerConnection("master"), "create database " & name)
        Return ServerConnection(name)
    End Function

    Public Function ServerConnection(ByVal database As String) As String
        Return "Server=127.0.0.1," & SqlPort & ";Database=" & database & ";User ID=sa;Password=x;Pooling=true"
    End Function

    Public Function Exec(ByVal con As String, ByVal sql As String, ParamArray values() As Object) As Object
        Using c As New SqlConnection(con)
            c.Open()
            Dim cmd As New SqlCommand(sql, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The rows a query gives, each with its fields joined by "|".</summary>
    Public Function Rows(ByVal con As String, ByVal sql As String, ParamArray values() As Object) As List(Of String)
        Dim found As New List(Of String)
        Using c = Open(con)
            Dim cmd As New SqlCommand(sql, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using r = cmd.ExecuteReader()
                While r.Read()
                    found.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(f) Convert.ToString(r(f)))))
                End While
            End Using
        End Using
        Return found
    End Function

    Public Function Open(ByVal con As String) As SqlConnection
        Dim c As New SqlConnection(con)
        c.Open()
        Return c
    End Function

    ''' <summary>Points the setup table's mail settings at the SMTP server run.sh started.</summary>
    Public Sub UseTestMail(ByVal con As String, ByVal fromEmail As String)
        Exec(con, "insert setup(smtpserver,smtpport,fromemail,crlink) values('127.0.0.1',@p0,@p1,'http://cr.example/')", CInt(SmtpPort), fromEmail)
    End Sub

    ''' <summary>
    ''' Sets CSKey under the LocalMachine key that the code reads it from (the path is taken from
    ''' 001's FindConString, so it is written in one place only).
    ''' </summary>
    Public Sub SetCSKey(ByVal value As String)
        Dim src = File.ReadAllText(Path.Combine(RepoRoot(), "001_CRAPI", "src", "Code.asmx.vb"))
        Dim keyPath = Regex.Match(src, "OpenSubKey\(""(SOFTWARE\\CydeVo\\[^""]+)""").Groups(1).Value
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(keyPath)
            If value Is Nothing Then k.DeleteValue("CSKey", False) Else k.SetValue("CSKey", value)
        End Using
    End Sub

    Public Function RepoRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(d.FullName, "CRSuite.sln"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    ''' <summary>The raw text (headers and decoded body) of every received message sent to the address.</summary>
    Public Function MailTo(ByVal address As String) As List(Of String)
        Dim found As New List(Of String)
        Dim folder = Path.Combine(MailDir, "new")
        If Not Directory.Exists(folder) Then Return found
        For Each f In Directory.GetFiles(folder)
            Dim raw = File.ReadAllText(f)
            Dim head = raw.Split({vbLf & vbLf, vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(0)
            If Regex.IsMatch(head, "^(To|Cc|X-RcptTo):.*" & Regex.Escape(address), RegexOptions.Multiline Or RegexOptions.IgnoreCase) Then
                found.Add(raw & DecodedParts(raw))
            End If
        Next
        Return found
    End Function

    Private Function DecodedParts(ByVal raw As String) As String
        Dim text = ""
        For Each m As Match In Regex.Matches(raw, "Content-Transfer-Encoding: base64\r?\n(?:[^\r\n]+\r?\n)*\r?\n([A-Za-z0-9+/=\r\n]+)")
            text &= vbLf & System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value.Replace(vbCr, "").Replace(vbLf, "")))
        Next
        For Each m As Match In Regex.Matches(raw, "Content-Transfer-Encoding: quoted-printable\r?\n(?:[^\r\n]+\r?\n)*\r?\n([\s\S]*?)(?:\r?\n--|$)")
            Dim qp = Regex.Replace(m.Groups(1).Value, "=\r?\n", "")
            text &= vbLf & Regex.Replace(qp, "=([0-9A-F]{2})", Function(x) ChrW(Convert.ToInt32(x.Groups(1).Value, 16)))
        Next
        Return text
    End Function
End Module
