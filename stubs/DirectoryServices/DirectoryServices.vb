' Stand-in for System.DirectoryServices, not Microsoft's code: serves a directory from an LDIF file (see Ldif.vb).
Namespace System.DirectoryServices

    <Flags> Public Enum AuthenticationTypes
        None = 0
        Secure = 1
        Encryption = 2
    End Enum

    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

    Public Class DirectoryServicesCOMException
        Inherits Runtime.InteropServices.COMException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ' An ADSI large integer (as IADsLargeInteger): HighPart = value >> 32, LowPart = low 32 bits, signed.
    Public Class LargeInteger
        Public ReadOnly Property HighPart As Integer
        Public ReadOnly Property LowPart As Integer
        Friend Sub New(value As Long)
            HighPart = CInt(value >> 32)
            LowPart = BitConverter.ToInt32(BitConverter.GetBytes(value), 0)
        End Sub
    End Class

    ' LDAP://host[:port][/dn]; no dn means the head of the host's domain. Binds (re-reading the file) at each use.
    Public Class DirectoryEntry
        Implements IDisposable
        Friend ReadOnly Path, User, Password As String

        Public Sub New(path As String, username As String, password As String)
            Me.Path = path : User = username : Me.Password = password
        End Sub

        ''' <summary>
        ''' authenticationType is dropped in this stub, whereas the real DirectoryEntry uses it for
        ''' how it binds.
        ''' </summary>
        Public Sub New(path As String, username As String, password As String, authenticationType As AuthenticationTypes)
            Me.New(path, username, password)
        End Sub

        Friend Function Bind(ByRef d As Ldif) As LdifEntry
            Dim rest = Path.Substring(Path.IndexOf("//") + 2), slash = rest.IndexOf("/"c)
            Dim dn = If(slash < 0, "", rest.Substring(slash + 1))
            d = Ldif.Bind(If(slash < 0, rest, rest.Substring(0, slash)).Split(":"c)(0), User, Password)
            Dim e = If(dn = "", d.Head, d.Find(dn))
            If e Is Nothing Then Throw New DirectoryServicesCOMException("There is no such object on the server.")
            Return e
        End Function

        ''' <summary>
        ''' Each read binds and rereads the file in this stub; the real DirectoryEntry binds once
        ''' and keeps a property cache.
        ''' </summary>
        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Bind(Nothing))
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PropertyCollection
        Private ReadOnly entry As LdifEntry
        Friend Sub New(e As LdifEntry)
            entry = e
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As PropertyValueCollection
            Get
                Return New PropertyValueCollection(entry.Values(propertyName), Ldif.IsLarge(propertyName))
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        ' Nothing, the one value (a LargeInteger for large-integer attributes), or an array of values.
        Public ReadOnly Property Value As Object
        Friend Sub New(v As List(Of String), large As Boolean)
            Dim o = v.Select(Function(s) If(large, CObj(New LargeInteger(CLng(s))), s)).ToArray()
            Value = If(o.Length = 0, Nothing, If(o.Length = 1, o(0), o))
        End Sub
    End Class

    Public Class DirectorySearcher
        Implements IDisposable
        Private ReadOnly root As DirectoryEntry
        Public Property Filter As String = "(objectClass=*)"
        Public Property SearchScope As SearchScope = DirectoryServices.SearchScope.Subtree
        ''' <summary>
        ''' PageSize is never read: FindAll returns every match, whereas a real search with PageSize
        ''' 0 stops at the server's size limit.
        ''' </summary>
        Public Property PageSize As Integer
        Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection

        Public Sub New(searchRoot As DirectoryEntry)
            root = searchRoot
        End Sub

        Public Function FindAll() As SearchResultCollection
            Dim d As Ldif = Nothing, b = root.Bind(d)
            Return New SearchResultCollection(d.Scope(b, SearchScope).Where(Function(x) Ldif.Match(x, Filter)).Select(Function(x) New SearchResult(x, PropertiesToLoad)).ToList())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResultCollection
        Inherits ObjectModel.ReadOnlyCollection(Of SearchResult)
        Implements IDisposable
        Friend Sub New(list As IList(Of SearchResult))
            MyBase.New(list)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' Only the attributes asked for (all when none were), large integers as Long.
    Public Class SearchResult
        Public ReadOnly Property Properties As New ResultPropertyCollection
        ''' <summary>
        ''' No adspath property is added in this stub, though a real search result always carries
        ''' one.
        ''' </summary>
        Friend Sub New(x As LdifEntry, load As Specialized.StringCollection)
            For Each a In x.Attrs
                If load.Count = 0 OrElse load.Cast(Of String).Contains(a.Key, StringComparer.OrdinalIgnoreCase) Then
                    Properties.Values(a.Key.ToLowerInvariant()) = New ResultPropertyValueCollection(a.Value.Select(Function(s) If(Ldif.IsLarge(a.Key), CObj(CLng(s)), s)).ToList())
                End If
            Next
        End Sub
    End Class

    ' Keyed by lower-case attribute name.
    Public Class ResultPropertyCollection
        Friend ReadOnly Values As New Dictionary(Of String, ResultPropertyValueCollection)

        Default Public ReadOnly Property Item(name As String) As ResultPropertyValueCollection
            Get
                Dim v As ResultPropertyValueCollection = Nothing
                Return If(Values.TryGetValue(name.ToLowerInvariant(), v), v, New ResultPropertyValueCollection(New List(Of Object)))
            End Get
        End Property

        Public ReadOnly Property PropertyNames As ICollection
            Get
                Return Values.Keys
            End Get
        End Property
    End Class

    Public Class ResultPropertyValueCollection
        Inherits ObjectModel.ReadOnlyCollection(Of Object)
        Friend Sub New(list As IList(Of Object))
            MyBase.New(list)
        End Sub
    End Class

End Namespace
