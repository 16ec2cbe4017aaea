' Stand-in for the site's sign-in, which is not rebuilt here: each request runs as the user named
' by ?user= (kept in a cookie), else by the SignInUser setting of Web.config, in that user's role.
Imports System.Security.Principal
Imports System.Web
Imports Polst.BusinessLogic
Imports Polst.BusinessLogic.Pages

Public Class SignInModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.AuthenticateRequest, AddressOf Authenticate
        AddHandler app.PostAcquireRequestState, AddressOf ForgetSessionUser
    End Sub

    Private Sub Authenticate(ByVal sender As Object, ByVal e As EventArgs)
        Dim context As HttpContext = CType(sender, HttpApplication).Context
        Dim name As String = context.Request.QueryString("user")
        If name IsNot Nothing Then
            context.Response.Cookies.Add(New HttpCookie("user", name))
        ElseIf context.Request.Cookies("user") IsNot Nothing Then
            name = context.Request.Cookies("user").Value
        Else
            name = ConfigurationManager.AppSettings("SignInUser")
        End If
        Dim user As Polst.Model.User = New UserProvider().GetUser(name)
        context.User = New GenericPrincipal(New GenericIdentity(name), If(user Is Nothing, New String() {}, New String() {user.Role}))
    End Sub

    ''' <summary>A new ?user= empties the session's user, so that SessionVars loads the new one.</summary>
    Private Sub ForgetSessionUser(ByVal sender As Object, ByVal e As EventArgs)
        Dim context As HttpContext = CType(sender, HttpApplication).Context
        If context.Request.QueryString("user") IsNot Nothing AndAlso context.Session IsNot Nothing Then SessionVars.CurrentUser = Nothing
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
        ' The module holds nothing to release.
    End Sub

End Class
