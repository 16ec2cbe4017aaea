Imports Polst.Model

Namespace Polst.BusinessLogic

    ''' <summary>
    ''' Looks up one users row by ID or by user name and turns it into a User through ToUser, which
    ''' returns Nothing when no row matches. The ID is compared as GUID text, the same form that
    ''' ToUser parses back with New Guid.
    ''' </summary>
    Public Class UserProvider

        Public Function GetUser(ByVal userID As Guid) As User
            Return ToUser(Db.Table("SELECT * FROM users WHERE UserID = @p0", userID.ToString()))
        End Function

        Public Function GetUser(ByVal userName As String) As User
            Return ToUser(Db.Table("SELECT * FROM users WHERE UserName = @p0", userName))
        End Function

        ''' <summary>The user of the table's first row, or Nothing when it has none.</summary>
        Private Function ToUser(ByVal dt As DataTable) As User
            If dt.Rows.Count = 0 Then Return Nothing
            Dim row As DataRow = dt.Rows(0)
            Return New User With {.UserID = New Guid(CStr(row("UserID"))), .UserName = CStr(row("UserName")), .Role = CStr(row("Role"))}
        End Function

    End Class

End Namespace
