' The served site as a browser reaches it (HTTP Basic sign-in, cookies, form postbacks), and the
' sample database and directory that each test starts from.
Public Class Site
    Public Const Url As String = "http://127.0.0.1:8080/admin/passwordresetportal/securitygroups/default.aspx"
    ''' <summary>
    ''' RepoRoot is two directories above the test binaries. Ldif and Db point at the files under
    ''' src/App_Data that the served site reads, and tests change those files in place.
    ''' </summary>
    Shared ReadOnly RepoRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Shared ReadOnly Ldif As String = IO.Path.Combine(RepoRoot, "src", "App_Data", "directory.ldif")
    Shared ReadOnly Db As String = IO.Path.Combine(RepoRoot, "src", "App_Data", "portal.db")
    ''' <summary>
    ''' Each Site keeps its own cookies across requests, so cookies set by Open are sent with the
    ''' later PostBack.
    ''' </summary>
    ReadOnly cookies As New CookieContainer
    ReadOnly user As String
    ''' <summary>
    ''' Body holds the last response; PostBack reads its hidden form fields from it, so a page must
    ''' be fetched first.
    ''' </summary>
    Public Body As String = ""
    Public Status As Integer
    Public Location As String

    ''' <summary>
    ''' Passing Nothing as the user name sends no Authorization header at all.
    ''' </summary>
    Sub New(Optional userName As String = "corp\admin")
        user = userName
    End Sub

    Shared Sub Reset()
        ' File.Delete does not throw when the file is absent. sqlite3 then runs schema.sql before
        ' sample.sql, with relative paths resolved from RepoRoot. WaitForExit keeps tests from
        ' querying a half-built database.
        IO.File.Delete(Db)
        Dim sqlite As New Diagnostics.ProcessStartInfo("sqlite3", """" & Db & """ "".read db/schema.sql"" "".read db/sample.sql""") With {.WorkingDirectory = RepoRoot, .UseShellExecute = False}
        Diagnostics.Process.Start(sqlite).WaitForExit()
        IO.File.Copy(IO.Path.Combine(RepoRoot, "stubs", "DirectoryServices", "sample.ldif"), Ldif, True)
    End Sub

    ''' <summary>Replaces text in the served directory file: pairs of old and new text.</summary>
    Shared Sub EditDirectory(ParamArray pairs() As String)
        Dim text = IO.File.ReadAllText(Ldif)
        ' Items pair up as find, replace, so an odd count raises IndexOutOfRangeException. Every
        ' occurrence is replaced, and each later pair sees the text left by the earlier ones.
        For i = 0 To pairs.Length - 1 Step 2
            ' A find string that is not present fails the test here, instead of leaving the file
            ' silently unchanged.
            Assert.Contains(pairs(i), text)
            text = text.Replace(pairs(i), pairs(i + 1))
        Next
        IO.File.WriteAllText(Ldif, text)
    End Sub

    Function Open() As String
        Return Send(Nothing)
    End Function

    ''' <summary>Posts the last page's form back as __doPostBack(target, argument) does, with extra fields.</summary>
    Function PostBack(target As String, Optional argument As String = "", Optional fields As String = "") As String
        ' Extra fields are appended as given, so the caller supplies the leading & and any
        ' encoding.
        Dim form = "__EVENTTARGET=" & Uri.EscapeDataString(target) & "&__EVENTARGUMENT=" & Uri.EscapeDataString(argument) & fields
        ' Only hidden inputs whose name starts with __ and whose attributes come in exactly this
        ' order are resent. Each value is HTML-decoded, then URL-encoded.
        For Each m As Match In Regex.Matches(Body, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            If m.Groups(1).Value <> "__EVENTTARGET" AndAlso m.Groups(1).Value <> "__EVENTARGUMENT" Then
                form &= "&" & m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value))
            End If
        Next
        Return Send(form)
    End Function

    ''' <summary>Clicks a row's menu item (0 View Members, 1 Manual Synchronization, 2 Delete); rows are sorted by group name.</summary>
    Function ClickMenu(row As Integer, item As Integer) As String
        Open()
        ' For example, ClickMenu(3, 1) posts target "RadGrid1$r3$RadMenu1" with argument "1".
        Return PostBack("RadGrid1$r" & row & "$RadMenu1", item.ToString())
    End Function

    Function Send(form As String) As String
        Dim request = DirectCast(WebRequest.Create(Url), HttpWebRequest)
        request.AllowAutoRedirect = False
        request.CookieContainer = cookies
        request.Timeout = 120000
        ' The header carries the user name joined to a fixed password, UTF-8 encoded and then
        ' Base64 encoded.
        If user IsNot Nothing Then request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(user & ":secret"))
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Text.Encoding.UTF8.GetBytes(form)
            request.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Dim response As HttpWebResponse
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = DirectCast(ex.Response, HttpWebResponse)
        End Try
        Using response
            Status = response.StatusCode
            Location = response.Headers("Location")
            Body = New IO.StreamReader(response.GetResponseStream()).ReadToEnd()
        End Using
        Return Body
    End Function

    ''' <summary>Runs SQL on the site's database; the rows come back with their fields joined by |.</summary>
    Shared Function Rows(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Db)
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' NULL arrives as DBNull, whose ToString gives an empty string, so a null
                        ' field shows as nothing between the bars.
                        result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i).ToString())))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function
End Class
