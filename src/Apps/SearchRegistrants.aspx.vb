' Runs a registrant search tied to a phone call. Beginning a call creates a call form and keeps
' its ID in a hidden field. It also enables the search panel and turns off the master page menu.
' Each search sends the form fields and the current user to the participant provider and binds the
' results to the grid. While a call is active, the search history ID is saved on that call form.
' The name combo boxes fill on demand from a session-held name table, and cancelling a call
' cancels its form and sets the ID back to -1.
Imports System.Data
Imports System.Text
Imports System.Web.UI.WebControls
Imports Polst.BusinessLogic
Imports Polst.BusinessLogic.Pages
Imports Polst.Model
Imports Telerik.Web.UI

Public Class Apps_SearchRegistrants
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Control fields for the markup; WithEvents lets the Handles clauses below attach to their
    ''' events.
    ''' </summary>
    Protected WithEvents rwPolstFormView As Global.Telerik.Web.UI.RadWindow
    Protected WithEvents rwNPF As Global.Telerik.Web.UI.RadWindow
    Protected WithEvents RadWindowManager1 As Global.Telerik.Web.UI.RadWindowManager
    Protected WithEvents txtCallFormID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Receives the ID of a call being cancelled, so that ID still posts back after CallFormID has
    ''' been reset to -1.
    ''' </summary>
    Protected WithEvents txtNPFCallFormID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnBeginCall As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancelCall As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnNoRegistrantFound As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblCurrentCall As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rcbLastName As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents rcbFirstName As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents txtMiddleName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRegistryID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBirthMonth As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBirthDay As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBirthYear As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAge As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RangeValidator1 As Global.System.Web.UI.WebControls.RangeValidator
    Protected WithEvents txtSSN As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RegularExpressionValidator1 As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents rblGender As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents txtAddress As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCounty As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtState As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtZip As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revZip As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnReset As Global.System.Web.UI.WebControls.Button
    Protected WithEvents pnlSearch As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents lblMatches As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlGrid As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlForm As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents upd1 As Global.System.Web.UI.UpdatePanel

    ''' <summary>
    ''' Both stay -1 unless an age is entered. The page object is rebuilt on every request, so they
    ''' never carry over between postbacks.
    ''' </summary>
    Private _intAgeSBYLow As Integer = -1
    Private _intAgeSBYHigh As Integer = -1

    ''' <summary>
    ''' Typed as PolstMaster so EnableMenu can be set; the cast throws if the page runs under a
    ''' master of another type.
    ''' </summary>
    Public Shadows ReadOnly Property Master() As PolstWebApp.Apps.PolstMaster
        Get
            Return CType(MyBase.Master, PolstWebApp.Apps.PolstMaster)
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks. The last-name lookup stores the raw typed text;
    ''' TextChanged stores it trimmed and lowercased.
    ''' </summary>
    Private Property CurrentLastName() As String
        Get
            Return CType(ViewState("CurrentLName"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("CurrentLName") = Value
        End Set
    End Property

    ''' <summary>
    ''' The call form ID lives in a hidden input, so the browser posts it back with every request.
    ''' -1 means no call is active. The getter throws if the field does not hold an integer, or
    ''' names a call that the signed-in user did not take, since the browser can post any ID.
    ''' </summary>
    Protected Property CallFormID() As Integer
        Get
            Dim id As Integer = CType(txtCallFormID.Value, Integer)
            ' AndAlso skips the provider lookup when no call is active. Any other value costs one
            ' call form fetch and ownership check on every read of this property.
            If id <> -1 AndAlso New CallFormProvider().GetCallForm(id).CallTakenBy.UserID <> SessionVars.CurrentUser.UserID Then
                Throw New InvalidOperationException("Call form " & id & " was not taken by you.")
            End If
            Return id
        End Get
        Set(ByVal Value As Integer)
            ' The setter does no check, so assigning -1 or a freshly created ID never throws.
            txtCallFormID.Value = CType(Value, String)
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Runs on first load only: clears the cached names and starts idle with the search
            ' panel locked. After that, the controls' own view state carries these settings.
            If Not Page.IsPostBack Then
                SessionVars.CurrentActiveUsersNames = Nothing
                'Put user code to initialize the page here
                btnCancelCall.Enabled = False
                btnNoRegistrantFound.Enabled = False
                lblCurrentCall.Visible = False
                pnlSearch.Enabled = False
            End If

        Catch exp As System.Threading.ThreadAbortException

        Catch exp As Exception
            ' ThreadAbortException is caught above and ignored. Any other failure is shown in
            ' lblMessage and passed to ErrorHandler instead of reaching the page.
            lblMessage.Visible = True
            lblMessage.Text = "Error: " & exp.Message

            ' Log the error.
            Dim objErrorHandler As New ErrorHandler
            objErrorHandler.SendErrorEmail(exp)
        End Try

    End Sub

    Protected Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ResetSearchFields()
    End Sub

    ''' <summary>
    ''' Clears only the search inputs and hides the grid; the call state and buttons are left to
    ''' ResetForm.
    ''' </summary>
    Private Sub ResetSearchFields()
        txtRegistryID.Text = String.Empty
        rcbLastName.Text = String.Empty
        rcbFirstName.Text = String.Empty
        txtMiddleName.Text = String.Empty
        txtRegistryID.Text = String.Empty
        txtBirthDay.Text = String.Empty
        txtBirthMonth.Text = String.Empty
        txtBirthYear.Text = String.Empty
        txtAge.Text = String.Empty
        txtSSN.Text = String.Empty
        rblGender.SelectedIndex = -1
        ' The gender list must contain an item whose value is empty. Otherwise FindByValue returns
        ' Nothing and this line throws.
        rblGender.Items.FindByValue("").Selected = True
        txtAddress.Text = String.Empty
        txtCity.Text = String.Empty
        txtCounty.Text = String.Empty
        txtState.Text = String.Empty
        txtZip.Text = String.Empty

        pnlGrid.Visible = False
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing. Any other value goes through CDate, so a DBNull or
    ''' non-date value throws instead of returning empty.
    ''' </summary>
    Protected Function GetAge(ByVal DOB As Object) As String
        Dim result As String
        If DOB Is Nothing Then
            result = String.Empty
        Else
            Dim provParticipant As New ParticipantProvider
            result = CStr(provParticipant.ExactAge(CDate(DOB)))
        End If

        Return result
    End Function

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        ' Server-side check for the range, SSN and zip validators, which also applies when
        ' client-side validation is skipped.
        If Not Page.IsValid Then Exit Sub

        Try
            If txtAge.Text.Trim() <> String.Empty Then
                ' Builds a birth-year window from the approximate age. With the current year Y and
                ' age 40, High is Y - 39 and Low is Y - 41. Integer.Parse throws on non-numeric
                ' text, and the catch below reports it.
                _intAgeSBYHigh = DatePart(DateInterval.Year, Date.Now) - Integer.Parse(txtAge.Text.Trim()) + 1
                _intAgeSBYLow = _intAgeSBYHigh - 2
            End If

            ' Copy form values into a SearchItem and call SearchParticipants.
            Dim searchFields As New SearchItem()
            searchFields.LastName = rcbLastName.Text.Trim()
            searchFields.FirstName = rcbFirstName.Text.Trim()
            searchFields.MiddleName = txtMiddleName.Text.Trim()
            searchFields.RegistryID = txtRegistryID.Text.Trim()
            searchFields.BirthMonth = txtBirthMonth.Text
            searchFields.BirthDay = txtBirthDay.Text
            searchFields.BirthYear = txtBirthYear.Text
            searchFields.ApproxAge = txtAge.Text
            searchFields.SSN = txtSSN.Text
            searchFields.GenderID = rblGender.SelectedValue
            searchFields.Address = txtAddress.Text.Trim()
            searchFields.City = txtCity.Text.Trim()
            searchFields.State = txtState.Text
            searchFields.County = txtCounty.Text.Trim()
            searchFields.Zip = txtZip.Text
            pnlGrid.Visible = True

            Dim provParticipant As New ParticipantProvider()
            ' The provider takes its arguments by position; note that County comes before State
            ' here, unlike the order in which they were set above.
            Dim results As ParticipantSearchResults = provParticipant.SearchParticipants(searchFields.LastName, searchFields.FirstName, searchFields.MiddleName, _
                                                                                         searchFields.RegistryID, _
                                                                                         searchFields.BirthMonth, searchFields.BirthDay, searchFields.BirthYear, _
                                                                                         searchFields.ApproxAge, searchFields.SSN, searchFields.GenderID, _
                                                                                         searchFields.Address, searchFields.City, _
                                                                                         searchFields.County, searchFields.State, searchFields.Zip, SessionVars.CurrentUser)

            RadGrid1.DataSource = results.Results
            RadGrid1.DataBind()
            ' The count is of all returned results, whatever the grid's paging shows.
            Me.lblMatches.Text = CType(results.Results.Count, String) & " Matches"


            ' Reading CallFormID checks that the signed-in user owns the call. It is read twice
            ' here, so the call form is fetched for the check and again for the update.
            If CallFormID <> -1 Then
                Dim provCallForm As New CallFormProvider()
                Dim call_form As CallForm = provCallForm.GetCallForm(CallFormID)
                ' Links this search to the active call. Each later search in the same call
                ' replaces the ID stored before it.
                call_form.SearchHistoryID = results.SearchHistoryId
                provCallForm.UpdateCallForm(call_form)
            End If

        Catch exp As System.Threading.ThreadAbortException

        Catch exp As Exception
            lblMessage.Visible = True
            lblMessage.Text = "Error: " & exp.Message

            ' Log the error.
            Dim objErrorHandler As New ErrorHandler
            objErrorHandler.SendErrorEmail(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the last-name box in batches of up to 20 rows. It filters the session name table by
    ''' the typed prefix and starts at the number of items the box already holds.
    ''' </summary>
    Protected Sub rcbLastName_ItemsRequested(ByVal o As Object, ByVal e As RadComboBoxItemsRequestedEventArgs) Handles rcbLastName.ItemsRequested
        Try
            Dim dv As DataView = SessionVars.CurrentActiveUsersNames.DefaultView

            rcbLastName.Items.Clear()

            Dim itemText As String = e.Text.Trim()
            ' Doubles single quotes so a typed name such as O'Neil cannot end the RowFilter string
            ' literal early.
            itemText = itemText.Replace("'", "''")
            Dim arr As New List(Of String)()
            Try
                Me.CurrentLastName = e.Text
                ' LIKE with a trailing * matches names starting with the typed text; an empty
                ' prefix matches every row.
                dv.RowFilter = "lastname LIKE '" & itemText & "*'"
                Dim itemOffset As Integer = e.NumberOfItems
                Dim endOffset As Integer
                Dim itemCount As Integer = dv.Count

                ' Example: with 45 matching rows and 20 items already loaded, rows 20 through 39
                ' are read. The next request reads rows 40 through 44, as endOffset is capped at
                ' 45.
                endOffset = itemOffset + 20
                If endOffset > itemCount Then
                    endOffset = itemCount
                End If
                Dim i As Integer = itemOffset
                ' The loop ends when i equals endOffset. If the item count already exceeds the row
                ' count, dv(i) goes out of range and the inner Catch reports No matches.
                While (i <> endOffset)
                    Dim item As New RadComboBoxItem(dv(i)("lastname").ToString())
                    ' Skips names already added in this batch, ignoring case. The list is new on
                    ' each request, so a name repeated in a later batch is added again.
                    If arr.IndexOf(dv(i)("lastname").ToString().ToLower()) = -1 Then
                        rcbLastName.Items.Add(item)
                        arr.Add(dv(i)("lastname").ToString().ToLower())
                    End If
                    i = i + 1
                End While
                ' The range counts filtered rows up to endOffset, including duplicates skipped
                ' above, not the items actually added.
                If itemCount > 0 Then
                    'We found items so show the range in the Text property.
                    e.Message = String.Format("Items <b>1</b>-<b>{0}</b> out of <b>{1}</b>", endOffset.ToString(), _
                    itemCount.ToString())
                Else
                    'We don't found items so show no matches message.
                    e.Message = "No matches"
                End If
            Catch
                ' Any failure while filtering or reading rows, such as a filter expression the
                ' DataView rejects, is shown as No matches instead of an error.
                e.Message = "No matches"
            End Try
        Catch exp As System.Threading.ThreadAbortException

        Catch exp As Exception
            lblMessage.Visible = True
            lblMessage.Text = "Error: " & exp.Message

            ' Log the error.
            Dim objErrorHandler As New ErrorHandler
            objErrorHandler.SendErrorEmail(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the last-name lookup on the firstname column. When a last name is entered,
    ''' results are limited to rows with exactly that last name.
    ''' </summary>
    Protected Sub rcbFirstName_ItemsRequested(ByVal o As Object, ByVal e As RadComboBoxItemsRequestedEventArgs) Handles rcbFirstName.ItemsRequested
        Try
            Dim dv As DataView = SessionVars.CurrentActiveUsersNames.DefaultView


            rcbFirstName.Items.Clear()

            Dim itemText As String = e.Text.Trim()
            itemText = itemText.Replace("'", "''")
            Dim arr As New List(Of String)()
            Try

                If rcbLastName.Text.Trim().Length > 0 Then
                    ' The last name is escaped the same way as the typed prefix before being
                    ' placed in the filter.
                    dv.RowFilter = "lastname = '" & rcbLastName.Text.Trim().Replace("'", "''") & "' AND firstname LIKE '" & itemText & "*'"
                Else
                    dv.RowFilter = "firstname LIKE '" & itemText & "*'"
                End If
                Dim itemCount As Integer = dv.Count
                Dim itemOffset As Integer = e.NumberOfItems
                Dim endOffset As Integer

                endOffset = itemOffset + 20
                If endOffset > itemCount Then
                    endOffset = itemCount
                End If
                Dim i As Integer = itemOffset
                While (i <> endOffset)
                    Dim item As New RadComboBoxItem(dv(i)("firstname").ToString())
                    If arr.IndexOf(dv(i)("firstname").ToString().ToLower()) = -1 Then
                        rcbFirstName.Items.Add(item)
                        arr.Add(dv(i)("firstname").ToString().ToLower())
                    End If
                    i = i + 1
                End While
                If itemCount > 0 Then
                    'We found items so show the range in the Text property.
                    e.Message = String.Format("Items <b>1</b>-<b>{0}</b> out of <b>{1}</b>", endOffset.ToString(), _
                    itemCount.ToString())

                Else
                    'We don't found items so show no matches message.
                    e.Message = "No matches for last name"

                End If
            Catch
                ' Filter or row errors show the same message as an empty result.
                e.Message = "No matches for last name"
            End Try
        Catch exp As System.Threading.ThreadAbortException

        Catch exp As Exception
            lblMessage.Visible = True
            lblMessage.Text = "Error: " & exp.Message

            ' Log the error.
            Dim objErrorHandler As New ErrorHandler
            objErrorHandler.SendErrorEmail(exp)
        End Try
    End Sub

    Protected Sub rcbLastName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rcbLastName.TextChanged
        ' Stores the trimmed, lowercased last name and moves focus to the first name for the next
        ' entry.
        CurrentLastName = rcbLastName.Text.Trim.ToLower
        rcbFirstName.Focus()
    End Sub

    Protected Sub btnBeginCall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBeginCall.Click
        Dim provCallForm As New CallFormProvider()
        ' Creates the call form for the current user at the current time. Its ID then lives in the
        ' hidden field for later requests.
        Dim cf As CallForm = provCallForm.NewCallForm(SessionVars.CurrentUser, Date.Now())

        Me.CallFormID = cf.CallFormID

        pnlSearch.Enabled = True
        btnCancelCall.Enabled = True
        btnNoRegistrantFound.Enabled = True
        Me.btnBeginCall.Enabled = False
        lblCurrentCall.Text = "Call began at " & CStr(cf.SearchStartedAt)
        lblCurrentCall.Visible = True
        ' The master menu stays disabled while the call is open; ResetForm turns it back on.
        Me.Master.EnableMenu = False
        Me.pnlGrid.Visible = False

        rcbLastName.Focus()

    End Sub

    Protected Sub btnCancelCall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelCall.Click
        ' Reads CallFormID three times in this block, each with its ownership check. An ID the
        ' user does not own throws here, and this handler has no catch.
        If Me.CallFormID <> -1 Then
            ' Copies the ID into the NPF field before CallFormID is reset, so the cancelled call's
            ' ID still reaches the browser.
            txtNPFCallFormID.Value = CType(Me.CallFormID, String)

            Dim provCallForm As New CallFormProvider()
            Dim call_form As CallForm = provCallForm.GetCallForm(Me.CallFormID)
            provCallForm.CancelCallForm(call_form)
            Me.CallFormID = -1
        End If

        ' Both resets run even when no call was active, so the page always returns to its idle
        ' state.
        ResetSearchFields()
        ResetForm()
    End Sub

    ''' <summary>
    ''' Undoes the control changes made in btnBeginCall_Click, but does not touch the search fields
    ''' or the grid.
    ''' </summary>
    Private Sub ResetForm()

        pnlSearch.Enabled = False
        btnCancelCall.Enabled = False
        btnNoRegistrantFound.Enabled = False
        Me.btnBeginCall.Enabled = True
        lblCurrentCall.Text = String.Empty
        lblCurrentCall.Visible = False

        Me.Master.EnableMenu = True
    End Sub

    Protected Sub RadGrid1_ItemDataBound(ByVal sender As Object, ByVal e As GridItemEventArgs) Handles RadGrid1.ItemDataBound
        Dim result As SearchResult = CType(e.Item.DataItem, SearchResult)
        ' DataItem is Nothing for rows that carry no SearchResult, such as header and footer rows,
        ' so only data rows get a button.
        If Not IsNothing(result) Then
            Dim javascript As New StringBuilder()
            ' Builds a button that calls the client function PolstFormView with this row's
            ' participant ID.
            javascript.Append("<input type='button' onclick='javascript:PolstFormView(" & result.ParticipantId.ToString() & ")' style='font-size: 10px' value='Polst Data' title='POLST Data'")
            ' Scores of 0 to 5 give a disabled button; 6 and above can be clicked.
            If result.Score < 6 Then
                javascript.Append(" disabled='disabled'")
            End If
            javascript.Append(" />")
            ' Overwrites the third cell's content with the button markup, skipping rows with fewer
            ' than three cells.
            If e.Item.Cells.Count > 2 Then
                Dim cell As TableCell = e.Item.Cells(2)
                cell.Text = javascript.ToString()
            End If

        End If
    End Sub
End Class
