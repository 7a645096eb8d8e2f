' Stand-in for Windows sign-in on IIS: takes the account name from the request's Basic credentials,
' without checking the password, and sets it as the request's user. A request without credentials
' gets 401 with a Basic challenge.
Imports System.Security.Principal
Imports System.Web

Public Class SignInModule
    Implements IHttpModule

    Public Sub Init(ByVal application As HttpApplication) Implements IHttpModule.Init
        AddHandler application.AuthenticateRequest, AddressOf Authenticate
    End Sub

    Private Sub Authenticate(ByVal sender As Object, ByVal e As EventArgs)
        Dim application As HttpApplication = sender
        Dim header As String = application.Request.Headers("Authorization")
        If header Is Nothing OrElse Not header.StartsWith("Basic ") Then
            application.Response.StatusCode = 401
            application.Response.AddHeader("WWW-Authenticate", "Basic realm=""portal""")
            application.CompleteRequest()
            Return
        End If
        Dim credentials As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6)))
        application.Context.User = New GenericPrincipal(New GenericIdentity(credentials.Split(":"c)(0), "Basic"), New String() {})
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

End Class
