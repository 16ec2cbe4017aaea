' Lists call forms in a RadGrid and lets users reload, page and delete them. Page load sets how
' the grid looks and what it allows. The search button and client AJAX requests both rebind the
' grid. TransformResult builds each result cell's link HTML.
Imports Telerik.Web.UI
Imports Polst.Model
Imports Polst.BusinessLogic
Imports System.Web.UI.WebControls
Imports System.Threading

Partial Class Apps_Search_CallForms
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        RadGrid1.MasterTableView.ExpandCollapseColumn.ExpandImageUrl = "../../Images/SinglePlus.gif"

        ' Users in the "user" role get no column filters.
        If User.IsInRole("user") Then
            RadGrid1.AllowFilteringByColumn = False
        End If

        ' The fifth column is hidden on every load.
        RadGrid1.Columns(4).Visible = False

    End Sub


    Protected Sub btnGetCallForms_Click(sender As Object, e As EventArgs) Handles btnGetCallForms.Click
        Try

            ' Starts new results on the first page, so an old page index cannot point past the new
            ' data.
            RadGrid1.CurrentPageIndex = 0
            RadGrid1.DataBind()

        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            lblMessage.Visible = True
            lblMessage.Text = "Error: " & ex.Message

            Dim eh As New ErrorHandler()
            eh.SendErrorEmail(ex)
        End Try

    End Sub

    Protected Sub RadAjaxManager1_AjaxRequest(sender As Object, e As Telerik.Web.UI.AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest

        ' Other argument strings are ignored.
        If e.Argument = "Rebind" Then
            RadGrid1.MasterTableView.SortExpressions.Clear()
            RadGrid1.MasterTableView.GroupByExpressions.Clear()
            RadGrid1.Rebind()

        ElseIf e.Argument = "RebindAndNavigate" Then
            RadGrid1.MasterTableView.SortExpressions.Clear()
            RadGrid1.MasterTableView.GroupByExpressions.Clear()
            ' PageCount is read before the rebind. For example, 5 pages gives index 4.
            RadGrid1.MasterTableView.CurrentPageIndex = RadGrid1.MasterTableView.PageCount - 1
            RadGrid1.Rebind()
        End If

    End Sub

    ''' <summary>
    ''' Only the two known results become links. A DBNull pId leaves ps empty, so the script call
    ''' becomes EditCallForm(7,1,).
    ''' </summary>
    Public Function TransformResult(ByVal Result As String, ByVal CallFormID As Integer, ByVal pId As Object) As String
        Dim ps As String = ""
        Dim outHTML As String
        If Not IsDBNull(pId) Then
            ps = pId.ToString
        End If

        Select Case Result
            Case "Registrant Found"
                outHTML = "<a href='javascript:EditCallForm(" & CallFormID & ",1," & ps & ")' title='View Call Form' style=""color: #284775"" onmouseover=""this.style.cursor='pointer'"">" & Result & "</a>"
            Case "Registrant Not Found"
                outHTML = "<a href='javascript:EditCallForm(" & CallFormID & ",0)' title='View Call Form' style=""color: #284775"" onmouseover=""this.style.cursor='pointer'"">" & Result & "</a>"
            Case Else
                outHTML = Result
        End Select

        Return outHTML
    End Function
    Protected Sub btniDelete_Click(sender As Object, e As ImageClickEventArgs)
        Dim btn As ImageButton = CType(sender, ImageButton)

        Dim cfp As New CallFormProvider
        ' CInt throws if CommandArgument is not numeric.
        cfp.DeleteCallForm(CInt(btn.CommandArgument))
        RadGrid1.DataBind()
    End Sub

End Class
