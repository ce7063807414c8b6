' Stand-in for System.DirectoryServices.AccountManagement, not Microsoft's code: serves a directory from an LDIF file (see Ldif.vb).
Imports System.DirectoryServices

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine = 0
        Domain = 1
    End Enum

    <Flags> Public Enum ContextOptions
        Negotiate = 1
        SecureSocketLayer = 4
    End Enum

    Public Enum IdentityType
        SamAccountName = 0
        DistinguishedName = 3
        Sid = 4
    End Enum

    ' name "host[:port]": binds at construction (re-reading the file); lookups stay in the host's domain.
    Public Class PrincipalContext
        Implements IDisposable
        Friend ReadOnly Dir As Ldif, Host, User, Password As String

        ''' <summary>
        ''' contextType, container and options are ignored in this stub; in the real
        ''' PrincipalContext the container sets where the context's searches start.
        ''' </summary>
        Public Sub New(contextType As ContextType, name As String, container As String, options As ContextOptions, userName As String, password As String)
            Host = name.Split(":"c)(0) : User = userName : Me.Password = password
            Dir = Ldif.Bind(Host, userName, password)
        End Sub

        Friend Function Find(value As String, ParamArray types As IdentityType()) As LdifEntry
            Return Dir.Scope(Dir.Head, SearchScope.Subtree).FirstOrDefault(Function(x) types.Any(Function(t) If(t = IdentityType.DistinguishedName, Ldif.Key(x.Dn) = Ldif.Key(value),
                Ldif.Same(x.First(If(t = IdentityType.Sid, "objectSid", "sAMAccountName")), value))))
        End Function

        ''' <summary>
        ''' Does nothing in this stub; the real context releases its server connection.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Principal
        Implements IDisposable
        Friend ReadOnly Entry As LdifEntry
        Public ReadOnly Property Context As PrincipalContext
        Public ReadOnly Property StructuralObjectClass As String
        Public ReadOnly Property DistinguishedName As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property SamAccountName As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property UserPrincipalName As String
        Public ReadOnly Property Sid As Security.Principal.SecurityIdentifier

        Friend Sub New(context As PrincipalContext, e As LdifEntry)
            Me.Context = context : Entry = e : DistinguishedName = e.Dn : Name = e.First("cn")
            StructuralObjectClass = If(e.IsA("group"), "group", If(e.IsA("computer"), "computer", "user"))
            SamAccountName = e.First("sAMAccountName") : DisplayName = e.First("displayName") : UserPrincipalName = e.First("userPrincipalName")
            Sid = New Security.Principal.SecurityIdentifier(e.First("objectSid"))
        End Sub

        Public Function GetUnderlyingObject() As Object
            Return New DirectoryEntry("LDAP://" & Context.Host & ":636/" & Entry.Dn, Context.User, Context.Password)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class GroupPrincipal
        Inherits Principal

        Friend Sub New(context As PrincipalContext, e As LdifEntry)
            MyBase.New(context, e)
        End Sub

        ' By SID, sAMAccountName or DN, within the context's domain.
        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As GroupPrincipal
            Dim e = context.Find(identityValue, IdentityType.Sid, IdentityType.SamAccountName, IdentityType.DistinguishedName)
            Return If(e IsNot Nothing AndAlso e.IsA("group"), New GroupPrincipal(context, e), Nothing)
        End Function

        ' Direct members (the group's member DNs) found anywhere in the forest, each with a context of its own domain (one bind per domain).
        Public Function GetMembers() As IEnumerable(Of Principal)
            Dim r As New List(Of Principal), contexts As New Dictionary(Of String, PrincipalContext)(StringComparer.OrdinalIgnoreCase)
            For Each dn In Entry.Values("member")
                Dim x = Context.Dir.Find(dn)
                If x Is Nothing Then Continue For
                Dim c As PrincipalContext = Nothing, domain = Ldif.DnsName(x.Dn)
                If Not contexts.TryGetValue(domain, c) Then
                    c = New PrincipalContext(ContextType.Domain, domain, Nothing, ContextOptions.Negotiate, Context.User, Context.Password)
                    contexts(domain) = c
                End If
                r.Add(If(x.IsA("group"), CType(New GroupPrincipal(c, x), Principal), New UserPrincipal(c, x)))
            Next
            Return r
        End Function
    End Class

    Public Class UserPrincipal
        Inherits Principal

        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            Dim e = context.Find(identityValue, identityType)
            Return If(e IsNot Nothing AndAlso e.IsA("user") AndAlso Not e.IsA("computer"), New UserPrincipal(context, e), Nothing)
        End Function

        Public ReadOnly Property GivenName As String
        Public ReadOnly Property Surname As String
        Public ReadOnly Property EmailAddress As String
        Public ReadOnly Property Enabled As Boolean?
        Public ReadOnly Property UserCannotChangePassword As Boolean
        Public ReadOnly Property PasswordNeverExpires As Boolean
        Public ReadOnly Property LastPasswordSet As DateTime?   ' UTC, from the pwdLastSet FILETIME; Nothing when 0 or absent

        Friend Sub New(context As PrincipalContext, e As LdifEntry)
            MyBase.New(context, e)
            GivenName = e.First("givenName") : Surname = e.First("sn") : EmailAddress = e.First("mail")
            Dim uac = CInt(If(e.First("userAccountControl"), "0")), pwd = CLng(If(e.First("pwdLastSet"), "0"))
            Enabled = (uac And 2) = 0   ' ACCOUNTDISABLE
            UserCannotChangePassword = (uac And &H40) <> 0   ' PASSWD_CANT_CHANGE
            PasswordNeverExpires = (uac And &H10000) <> 0   ' DONT_EXPIRE_PASSWORD
            If pwd <> 0 Then LastPasswordSet = DateTime.FromFileTimeUtc(pwd)
        End Sub
    End Class

End Namespace
