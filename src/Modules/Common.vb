' Shared site modules the admin pages call: session set-up, styling, debug log, grid settings,
' admin roles, decryption of stored secrets, directory name helpers.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

Namespace Passwordstate

    Public Class Common

        ''' <summary>
        ''' Each call builds a new, unopened connection, prefixing the SQLNCLI11 provider to the
        ''' configured string; Exec and QueryTable open and dispose it in a Using block, so none is
        ''' shared between calls.
        ''' </summary>
        Friend Shared Function NewConnection() As OleDbConnection
            Return New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        End Function

        ''' <summary>
        ''' OLE DB binds parameters by position, not by name, so every value is added as "p" and the
        ''' n-th value fills the n-th ? in sql; the values and the ? marks must match in count.
        ''' </summary>
        Friend Shared Sub Exec(sql As String, ParamArray values() As Object)
            Using DBConnection = NewConnection()
                Dim DBCommand As New OleDbCommand(sql, DBConnection)
                For Each v In values
                    DBCommand.Parameters.AddWithValue("p", v)
                Next
                DBConnection.Open()
                DBCommand.ExecuteNonQuery()
                DBCommand.Dispose()
            End Using
        End Sub

        ''' <summary>
        ''' Copies the reader's rows into a new DataTable typed from its column names and field
        ''' types, so the result outlives the connection; an empty result still gives the columns
        ''' with no rows.
        ''' </summary>
        Friend Shared Function QueryTable(sql As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using DBConnection = NewConnection()
                DBConnection.Open()
                Dim DBCommand As New OleDbCommand(sql, DBConnection)
                For Each v In values
                    DBCommand.Parameters.AddWithValue("p", v)
                Next
                Dim reader = DBCommand.ExecuteReader()
                For i = 0 To reader.FieldCount - 1
                    table.Columns.Add(reader.GetName(i), reader.GetFieldType(i))
                Next
                While reader.Read()
                    Dim row = table.NewRow()
                    For i = 0 To reader.FieldCount - 1
                        ' SQL NULLs arrive as DBNull, which is why callers read fields through
                        ' CheckNullByte.
                        row(i) = reader(i)
                    Next
                    table.Rows.Add(row)
                End While
                reader.Dispose()
                DBCommand.Dispose()
            End Using
            Return table
        End Function

        Friend Shared ReadOnly Property SessionUserID As String
            Get
                Return CheckNullByte(HttpContext.Current.Session("UserID"))
            End Get
        End Property

        ''' <summary>
        ''' Queries only while the session has no UserID, so later requests in the same session skip
        ''' the database.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(pagePath As String)
            Dim context = HttpContext.Current
            If SessionUserID <> "" Then Return
            ' An anonymous request gives an empty name; then no query runs and the request goes to
            ' the unknown-user page.
            Dim name = If(context.User Is Nothing, "", context.User.Identity.Name.ToLower())
            Dim table = If(name = "", Nothing, QueryTable("SELECT UserID, UserCultureInfo, ScreenResolution FROM [UserAccounts] WHERE (UserID = ?)", name))
            If table Is Nothing OrElse table.Rows.Count = 0 Then
                ' Redirect with True ends the request, so the session keeps no UserID and the next
                ' request repeats the lookup.
                context.Response.Redirect("/error/unknownuser.aspx", True)
                Return
            End If
            context.Session("UserID") = table.Rows(0)("UserID").ToString()
            context.Session("UserCultureInfo") = CheckNullByte(table.Rows(0)("UserCultureInfo"))
            context.Session("ScreenResolution") = CheckNullByte(table.Rows(0)("ScreenResolution"))
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            ' ToAbsolute resolves ~ from the application root, e.g. a site at /pw gets
            ' /pw/styles/portal.css.
            Return "<link rel=""stylesheet"" type=""text/css"" href=""" & VirtualPathUtility.ToAbsolute("~/styles/portal.css") & """ />"
        End Function

        ' Records, then shows the error page - unless an earlier Response.Redirect (whose
        ' ThreadAbortException the caller's Catch may have caught) is already under way.
        Public Shared Sub AddDebugInfoData(debugType As String, text As String, level As String)
            ' Written first because the redirect with True ends the request and nothing after it
            ' runs.
            AddDebugInfoDataNoRedirect(debugType, text, level)
            If Not HttpContext.Current.Response.IsRequestBeingRedirected Then
                HttpContext.Current.Response.Redirect("/error/generalerror.aspx", True)
            End If
        End Sub

        Public Shared Sub AddDebugInfoDataNoRedirect(debugType As String, text As String, level As String)
            Exec("INSERT INTO [DebugInfo] (DebugDateTime, UserID, DebugType, Description, Level) VALUES (GETDATE(), ?, ?, ?, ?)", SessionUserID, debugType, text, level)
        End Sub

        Public Shared Function CheckNullByte(value As Object) As String
            ' Nothing and DBNull both give "", so callers test one empty value; anything else goes
            ' through ToString, e.g. 5 gives "5".
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString()
        End Function

        ''' <summary>
        ''' Compares string forms, so 5 matches a cell holding "5", and a Nothing value matches a
        ''' DBNull cell since both become ""; stops at the first match.
        ''' </summary>
        Public Shared Function QueryValueExistsInDataTable(table As DataTable, column As String, value As Object) As Boolean
            For Each row As DataRow In table.Rows
                If row(column).ToString() = CheckNullByte(value) Then Return True
            Next
            Return False
        End Function

        Public Shared Function GetCurrentDateTime() As DateTime
            Return DateTime.Now
        End Function
    End Class

    Public Class GridSetting
        ' Stored PageSize: 0 = paging off (show all), n = paging on with n rows; no row = the markup's defaults.
        Public Shared Sub LoadGridSettings(gridName As String, screenResolution As Object, grid As Telerik.Web.UI.RadGrid)
            ' Keyed by user, grid and screen resolution, so one user can keep a page size per
            ' resolution; a Nothing resolution is looked up as "".
            Dim table = Common.QueryTable("SELECT PageSize FROM [GridSettings] WHERE (UserID = ?) AND (GridName = ?) AND (ScreenResolution = ?)", Common.SessionUserID, gridName, Common.CheckNullByte(screenResolution))
            If table.Rows.Count = 0 Then Return
            ' E.g. a stored 25 turns paging on with 25 rows; a stored 0 turns paging off and
            ' leaves PageSize as the markup set it.
            Dim size = CInt(table.Rows(0)("PageSize"))
            grid.AllowPaging = size > 0
            If size > 0 Then grid.PageSize = size
        End Sub

        Public Shared Sub SaveGridSettings(gridName As String, screenResolution As Object, grid As Telerik.Web.UI.RadGrid, pageSize As Object)
            Dim userID = Common.SessionUserID, resolution = Common.CheckNullByte(screenResolution)
            ' Delete then insert keeps one row per user, grid and resolution, as two separate
            ' statements with no transaction.
            Common.Exec("DELETE FROM [GridSettings] WHERE (UserID = ?) AND (GridName = ?) AND (ScreenResolution = ?)", userID, gridName, resolution)
            ' With paging off, 0 is stored whatever pageSize holds, which LoadGridSettings reads
            ' back as paging off; otherwise CInt(pageSize) must succeed.
            Common.Exec("INSERT INTO [GridSettings] (UserID, GridName, ScreenResolution, PageSize) VALUES (?, ?, ?, ?)", userID, gridName, resolution, If(grid.AllowPaging, CInt(pageSize), 0))
        End Sub
    End Class

    Public Class SecurityAdmin
        Public Shared Function QueryIfSecurityAdminRole(roleName As String) As Boolean
            Return Common.QueryTable("SELECT Role FROM [SecurityAdministrators] WHERE (UserID = ?) AND (Role = ?)", Common.SessionUserID, roleName).Rows.Count > 0
        End Function
    End Class

    Public Class Crypto
        ' Stored value: base64( 16-byte IV || AES-256-CBC PKCS7 ciphertext of the UTF-8 text ); key: appSetting EncryptionKey (base64).
        Public Shared Function AES_Decrypt(cipherText As String) As String
            ' Empty input returns "" without reading the key; otherwise, e.g., 48 decoded bytes
            ' split into a 16-byte IV and 32 bytes (two AES blocks) of ciphertext.
            If cipherText = "" Then Return ""
            Dim data = Convert.FromBase64String(cipherText)
            Dim iv(15) As Byte
            Array.Copy(data, iv, 16)
            Using algorithm = Aes.Create()
                ' Uses the Aes defaults, CBC and PKCS7; a wrong key or damaged data usually fails
                ' the padding check and throws CryptographicException.
                Using decryptor = algorithm.CreateDecryptor(Convert.FromBase64String(ConfigurationManager.AppSettings("EncryptionKey")), iv)
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        End Function
    End Class

    Public Class ActiveDirectory
        ' "CN=x,OU=y,DC=corp,DC=example,DC=com" -> "corp.example.com"
        Public Shared Function GetDomainFQDN(distinguishedName As String) As String
            ' Keeps the DC= parts in order, trimmed and matched case-insensitively; a DN with no
            ' DC= parts gives "".
            Dim parts As New List(Of String)
            For Each part In distinguishedName.Split(","c)
                part = part.Trim()
                If part.StartsWith("DC=", StringComparison.OrdinalIgnoreCase) Then parts.Add(part.Substring(3))
            Next
            Return String.Join(".", parts)
        End Function
    End Class

End Namespace
