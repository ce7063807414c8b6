' Stand-in for SQL Server's OLE DB provider (not the real System.Data.OleDb): hands the code's OLE DB
' calls on to SQLite through Mono's Mono.Data.Sqlite (/usr/lib/mono/4.5/Mono.Data.Sqlite.dll).
' Parameters bind by position to the ? placeholders; GETDATE(), CHARINDEX() and SUBSTRING() are added as SQLite functions.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Cn As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(GetDateFunction))
            SqliteFunction.RegisterFunction(GetType(CharIndexFunction))
            SqliteFunction.RegisterFunction(GetType(SubstringFunction))
        End Sub

        ' Mono.Data.Sqlite expands |DataDirectory| (Mono's ASP.NET host sets it to the app's App_Data).
        Public Sub New(connectionString As String)
            Cn = New SqliteConnection(Regex.Replace(connectionString, "(?i)\bProvider=[^;]*;?", ""))
        End Sub

        Public Sub Open()
            Cn.Open()
        End Sub

        Public Sub Close()
            Cn.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Cn.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ' OLE DB ignores the name: values go to the ? placeholders in the order they are added.
        Public Sub AddWithValue(parameterName As String, value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly Cmd As SqliteCommand
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(sql As String, connection As OleDbConnection)
            Cmd = New SqliteCommand(sql, connection.Cn)
        End Sub

        Private Sub Bind()
            Cmd.Parameters.Clear()
            For Each v In Parameters.Values
                If v Is Nothing Then
                    v = DBNull.Value
                ElseIf TypeOf v Is Boolean Then
                    v = If(CBool(v), 1, 0)
                ElseIf TypeOf v Is DateTime Then
                    v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                End If
                Cmd.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Bind()
            Return New OleDbDataReader(Cmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Bind()
            Return Cmd.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Cmd.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly R As SqliteDataReader

        Friend Sub New(reader As SqliteDataReader)
            R = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return R.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return R.FieldCount
            End Get
        End Property

        Public Function Read() As Boolean
            Return R.Read()
        End Function

        Public Function GetName(i As Integer) As String
            Return R.GetName(i)
        End Function

        ' From the declared column type, as SQL Server would report it.
        Public Function GetFieldType(i As Integer) As Type
            Select Case R.GetDataTypeName(i).ToUpperInvariant()
                Case "BIT" : Return GetType(Boolean)
                Case "DATETIME" : Return GetType(DateTime)
                Case "INTEGER" : Return GetType(Long)
                Case "TEXT" : Return GetType(String)
                Case Else : Return GetType(Object)
            End Select
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Item(R.GetOrdinal(name))
            End Get
        End Property

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                If R.IsDBNull(i) Then Return DBNull.Value
                ' SQL Server turns the strings 'True'/'False' into bit when stored; SQLite keeps the text.
                If R.GetDataTypeName(i).ToUpperInvariant() = "BIT" Then
                    Try
                        Dim s = R.GetString(i).Trim()
                        Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
                    Catch ex As InvalidCastException ' stored as a number
                    End Try
                End If
                Return R.GetValue(i)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            R.Dispose()
        End Sub
    End Class

    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class GetDateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class

    ' CHARINDEX(find, text): 1-based position, 0 when absent (case-insensitive, as SQL Server's default collation).
    <SqliteFunction(Name:="CHARINDEX", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class CharIndexFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If TypeOf args(0) Is DBNull OrElse TypeOf args(1) Is DBNull Then Return DBNull.Value
            Return args(1).ToString().IndexOf(args(0).ToString(), StringComparison.OrdinalIgnoreCase) + 1
        End Function
    End Class

    ' SUBSTRING(text, start, length) as SQL Server has it: a negative length fails the statement (SQLite's own gives '').
    ' An Exception returned from Invoke is raised by Mono.Data.Sqlite as an SQL error.
    <SqliteFunction(Name:="SUBSTRING", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class SubstringFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If args.Any(Function(a) TypeOf a Is DBNull) Then Return DBNull.Value
            Dim text = args(0).ToString(), start = CLng(args(1)), length = CLng(args(2))
            If length < 0 Then Return New ArgumentException("Invalid length parameter passed to the LEFT or SUBSTRING function.")
            Dim first = Math.Max(start, 1), last = Math.Min(start + length - 1, text.Length)
            Return If(last < first, "", text.Substring(CInt(first - 1), CInt(last - first + 1)))
        End Function
    End Class

End Namespace
