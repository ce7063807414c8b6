' Stand-in for IIS Windows sign-in (not the real thing): the user name of an HTTP Basic Authorization
' header becomes the signed-in Windows user; no header gets a 401 challenge. The password is not
' checked here - that belongs to the domain.
Imports System.Security.Principal
Imports System.Text
Imports System.Web

Public Class BasicSignInModule
    Implements IHttpModule

    Public Sub Init(application As HttpApplication) Implements IHttpModule.Init
        AddHandler application.AuthenticateRequest, AddressOf OnAuthenticateRequest
    End Sub

    Private Sub OnAuthenticateRequest(sender As Object, e As EventArgs)
        Dim application = DirectCast(sender, HttpApplication)
        Dim header = application.Request.Headers("Authorization")
        If header IsNot Nothing AndAlso header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
            Dim credentials = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
            Dim colon = credentials.IndexOf(":"c)
            Dim name = If(colon < 0, credentials, credentials.Substring(0, colon))
            If name <> "" Then
                application.Context.User = New GenericPrincipal(New GenericIdentity(name, "Basic"), New String() {})
                Return
            End If
        End If
        application.Response.StatusCode = 401
        application.Response.AddHeader("WWW-Authenticate", "Basic realm=""Password Reset Portal""")
        application.CompleteRequest()
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
