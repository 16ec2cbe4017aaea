Imports System.Web
Imports Polst.Model

Namespace Polst.BusinessLogic.Pages

    ''' <summary>Values kept in the ASP.NET session of the current request.</summary>
    Public Class SessionVars

        ''' <summary>The signed-in user, loaded by name when the session holds none.</summary>
        Public Shared Property CurrentUser() As User
            Get
                If HttpContext.Current.Session("CurrentUser") Is Nothing Then
                    HttpContext.Current.Session("CurrentUser") = New UserProvider().GetUser(HttpContext.Current.User.Identity.Name)
                End If
                Return CType(HttpContext.Current.Session("CurrentUser"), User)
            End Get
            Set(ByVal Value As User)
                HttpContext.Current.Session("CurrentUser") = Value
            End Set
        End Property

        ''' <summary>Last and first names of the active participants; Nothing clears them and the next read loads them again.</summary>
        Public Shared Property CurrentActiveUsersNames() As DataTable
            Get
                If HttpContext.Current.Session("CurrentActiveUsersNames") Is Nothing Then
                    HttpContext.Current.Session("CurrentActiveUsersNames") = New ParticipantProvider().GetParticipantNames()
                End If
                Return CType(HttpContext.Current.Session("CurrentActiveUsersNames"), DataTable)
            End Get
            Set(ByVal Value As DataTable)
                HttpContext.Current.Session("CurrentActiveUsersNames") = Value
            End Set
        End Property

    End Class

End Namespace
