' Stand-in for Active Directory, not Microsoft's code: the directory read from an LDIF file
' (appSetting DirectoryLdifFile), re-read at each bind. Used by DirectoryServices.vb and AccountManagement.vb.
Namespace System.DirectoryServices

    Friend Class LdifEntry
        Public Dn As String
        Public Attrs As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        Function Values(name As String) As List(Of String)
            Dim v As List(Of String) = Nothing
            Return If(Attrs.TryGetValue(name, v), v, New List(Of String))
        End Function

        Function First(name As String) As String
            Return Values(name).FirstOrDefault()
        End Function

        Function IsA(objectClass As String) As Boolean
            Return Values("objectClass").Contains(objectClass, StringComparer.OrdinalIgnoreCase)
        End Function
    End Class

    Friend Class Ldif
        Public Entries As New List(Of LdifEntry)
        Public Head As LdifEntry   ' the domain head of the host bound to
        Shared ReadOnly LargeIntegers As String() = {"maxPwdAge", "pwdLastSet", "msDS-MaximumPasswordAge"}

        ' Reads the file, finds the host's domain and checks the credentials; throws as a failed bind does.
        Shared Function Bind(host As String, user As String, password As String) As Ldif
            Dim d As New Ldif, e As LdifEntry = Nothing
            Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Configuration.ConfigurationManager.AppSettings("DirectoryLdifFile"))
            ' Each line is read as one name: value pair split at its first colon; unlike the LDIF
            ' format, folded continuation lines and base64 (::) values are not decoded.
            For Each line In IO.File.ReadAllLines(file)
                If line.Trim() = "" Then
                    e = Nothing
                ElseIf Not line.StartsWith("#") Then
                    Dim i = line.IndexOf(":"c), name = line.Substring(0, i).Trim(), value = line.Substring(i + 1).Trim()
                    If name.ToLowerInvariant() = "dn" Then
                        e = New LdifEntry With {.Dn = value}
                        d.Entries.Add(e)
                    Else
                        If Not e.Attrs.ContainsKey(name) Then e.Attrs(name) = New List(Of String)
                        e.Attrs(name).Add(value)
                    End If
                End If
            Next
            d.Head = d.Entries.FirstOrDefault(Function(x) x.IsA("domainDNS") AndAlso Same(DnsName(x.Dn), host))
            If d.Head Is Nothing Then
                Dim dc = d.Entries.FirstOrDefault(Function(x) x.IsA("computer") AndAlso Same(x.First("dNSHostName"), host))
                If dc IsNot Nothing Then d.Head = d.DomainOf(dc.Dn)
            End If
            If d.Head Is Nothing Then Throw New DirectoryServicesCOMException("The server is not operational.")
            ' NETBIOS\sam, sam or UPN; the NetBIOS name comes from the domain's crossRef entry.
            Dim nb As String = Nothing, sam = If(user, "")
            If sam.Contains("\") Then nb = sam.Split("\"c)(0) : sam = sam.Split("\"c)(1)
            If Not d.Entries.Any(Function(x) x.IsA("user") AndAlso x.First("userPassword") IsNot Nothing AndAlso x.First("userPassword") = password AndAlso
                    (Same(x.First("sAMAccountName"), sam) AndAlso (nb Is Nothing OrElse Same(d.NetBIOS(x), nb)) OrElse nb Is Nothing AndAlso Same(x.First("userPrincipalName"), sam))) Then
                Throw New DirectoryServicesCOMException("The user name or password is incorrect.")
            End If
            Return d
        End Function

        Shared Function Same(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Shared Function Key(dn As String) As String
            Return String.Join(",", dn.Split(","c).Select(Function(p) p.Trim())).ToLowerInvariant()
        End Function

        ' DNS name of a domain from the DC= parts of a DN.
        Shared Function DnsName(dn As String) As String
            Return String.Join(".", dn.Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p.StartsWith("DC=", StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Substring(3)))
        End Function

        Function Find(dn As String) As LdifEntry
            Return Entries.FirstOrDefault(Function(x) Key(x.Dn) = Key(dn))
        End Function

        ' The head (objectClass domainDNS) of the domain holding dn: the longest one dn ends with.
        Function DomainOf(dn As String) As LdifEntry
            Dim k = Key(dn)
            Return Entries.Where(Function(x) x.IsA("domainDNS") AndAlso (k = Key(x.Dn) OrElse k.EndsWith("," & Key(x.Dn)))).OrderByDescending(Function(x) x.Dn.Length).FirstOrDefault()
        End Function

        Function NetBIOS(x As LdifEntry) As String
            Dim h = DomainOf(x.Dn)
            Dim cr = Entries.FirstOrDefault(Function(c) c.IsA("crossRef") AndAlso h IsNot Nothing AndAlso Key(If(c.First("nCName"), "")) = Key(h.Dn))
            Return If(cr Is Nothing, Nothing, cr.First("nETBIOSName"))
        End Function

        ' Entries in scope of base b, base first; a search does not leave b's domain (child domains are apart).
        Function Scope(b As LdifEntry, s As SearchScope) As IEnumerable(Of LdifEntry)
            Dim k = Key(b.Dn), h = DomainOf(b.Dn)
            Return Entries.Where(Function(x) Key(x.Dn) = k AndAlso s <> SearchScope.OneLevel OrElse s <> SearchScope.Base AndAlso Key(x.Dn).EndsWith("," & k) AndAlso DomainOf(x.Dn) Is h AndAlso
                (s = SearchScope.Subtree OrElse Key(x.Dn).IndexOf(","c) = Key(x.Dn).Length - k.Length - 1)).OrderBy(Function(x) If(Key(x.Dn) = k, 0, 1))
        End Function

        ' LDAP filter: (a=b), (a=*), (&(..)(..)); names and values case-insensitive, any value of a multi-valued attribute.
        Shared Function Match(x As LdifEntry, f As String) As Boolean
            f = f.Trim()
            If f.StartsWith("(") Then f = f.Substring(1, f.Length - 2).Trim()
            If f.StartsWith("&") Then
                Dim parts As New List(Of String), depth = 0, start = 0
                For i = 1 To f.Length - 1
                    If f(i) = "("c Then
                        If depth = 0 Then start = i
                        depth += 1
                    ElseIf f(i) = ")"c Then
                        depth -= 1
                        If depth = 0 Then parts.Add(f.Substring(start, i - start + 1))
                    End If
                Next
                Return parts.All(Function(p) Match(x, p))
            End If
            Dim n = f.Substring(0, f.IndexOf("="c)), v = f.Substring(f.IndexOf("="c) + 1)
            Return x.Values(n).Any(Function(y) v = "*" OrElse Same(y, v))
        End Function

        Shared Function IsLarge(name As String) As Boolean
            Return LargeIntegers.Contains(name, StringComparer.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
