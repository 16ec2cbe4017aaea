Imports Polst.BusinessLogic
Imports Polst.BusinessLogic.Pages
Imports Polst.Model
Imports System.Threading
Imports System.Web.UI.WebControls

Public Class Apps_Forms_NPF_CallForm
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents scm1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents tclHead As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents btnlDelete As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents trwDelete As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents cvSearchBegan As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rtpSearchBegan As Global.Telerik.Web.UI.RadDateTimePicker
    Protected WithEvents cvSearchEnded As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rtpSearchEnded As Global.Telerik.Web.UI.RadDateTimePicker
    Protected WithEvents rvMedicUnit As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents ddlMedicUnit As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlHospital As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rvNotFound As Global.System.Web.UI.WebControls.RangeValidator
    Protected WithEvents ddlNotFoundReason As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rvRequestReason As Global.System.Web.UI.WebControls.RangeValidator
    Protected WithEvents ddlRequestReason As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cvMRHConsult As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rblMRHConsult As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents ddlTakenBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlRecordedBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RangeValidator2 As Global.System.Web.UI.WebControls.RangeValidator
    Protected WithEvents ddlCallTakenAt As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents tblvNotes As Global.txtBoxLengthValidator.TextBoxLengthValidator
    Protected WithEvents txtNote As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ValidationSummary1 As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents pnlForm As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Private _blnEdit As Boolean = False
    Private _objCF As CallForm
    Private callFormProvider = New CallFormProvider

    ''' <summary>
    ''' Reads the "cfid" request parameter as an integer and returns -1 when it is absent; CType
    ''' throws if the value is present but not numeric.
    ''' </summary>
    Private ReadOnly Property CallFormID() As Int32
        Get
            Dim intCallFormID As Int32 = -1
            'get call form id if passed in
            If Not Request.Params("cfid") Is Nothing Then
                intCallFormID = CType(Request.Params("cfid"), Int32)
            End If

            Return intCallFormID
        End Get
    End Property

    ''' <summary>
    ''' Runs on every request, postbacks included, before any click or validation handler, so the
    ''' call form and edit flag are in place when those handlers run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try


            ' Without a "cfid" parameter nothing is loaded, and _objCF stays Nothing for the rest
            ' of the request.
            If Not Request.Params("cfid") Is Nothing Then

                ' The record is fetched again on each postback, so the submit and delete handlers
                ' work on a fresh copy of the stored call form rather than on one kept between
                ' requests.
                _objCF = callFormProvider.GetCallForm(Request.Params("cfid"))

                ' A call station value above zero marks a form that has already been filled in.
                ' For example, CallTakenAt = 0 opens it as a new entry with defaults, while
                ' CallTakenAt = 3 opens it in edit mode.
                If _objCF.CallTakenAt > 0 Then _blnEdit = True
                ' Lists, defaults and stored values are bound only on the first request; on
                ' postback the controls keep the user's selections through ViewState.
                If Not IsPostBack Then
                    Page.Form.DefaultFocus = ddlMedicUnit.UniqueID
                    Page.Form.DefaultButton = btnSubmit.UniqueID

                    ' The delete row appears only for a form in edit mode, and only when the
                    ' current user is not in the "user" role.
                    If _blnEdit AndAlso Not User.IsInRole("user") Then
                        trwDelete.Visible = True
                    Else
                        trwDelete.Visible = False
                    End If

                    ' LoadLists must run before LoadFormData, because LoadFormData picks items by
                    ' value in the lists that LoadLists fills.
                    LoadLists()
                    If _blnEdit Then LoadFormData()

                End If
            End If

        Catch ex As ThreadAbortException 'Normal - end button was clicked
        Catch ex As Exception
            ' On failure the message is shown on the page and the exception is passed to
            ' ErrorHandler, and the page still renders.
            lblMessage.Visible = True
            lblMessage.Text = "Error: " + ex.Message
            Dim handler As New ErrorHandler()
            handler.SendErrorEmail(ex)
        End Try
    End Sub

    Private Sub LoadActiveCallForm()

    End Sub

    ''' <summary>
    ''' Selects the stored value in each list through FindByValue. When the value is missing from a
    ''' list, FindByValue returns Nothing and the list keeps its default first item, which for most
    ''' lists is the blank -1 entry.
    ''' </summary>
    Private Sub LoadFormData()
        Dim li As ListItem
        li = ddlMedicUnit.Items.FindByValue(_objCF.MedicUnitID)
        If Not li Is Nothing Then
            li.Selected = True
        End If

        li = ddlNotFoundReason.Items.FindByValue(_objCF.NFReasonID)
        If Not li Is Nothing Then
            li.Selected = True
        End If

        li = ddlRequestReason.Items.FindByValue(_objCF.CallReasonID)
        If Not li Is Nothing Then
            li.Selected = True
        End If

        ' User lists are keyed by "userid", so the stored user's ID is matched in its string form.
        li = ddlRecordedBy.Items.FindByValue(_objCF.CallRecordedBy.UserID.ToString())
        If Not li Is Nothing Then
            li.Selected = True
        End If

        li = ddlTakenBy.Items.FindByValue(_objCF.CallTakenBy.UserID.ToString())
        If Not li Is Nothing Then
            li.Selected = True
        End If

        li = ddlHospital.Items.FindByValue(_objCF.HospitalID)
        If Not li Is Nothing Then
            li.Selected = True
        End If

        ' If the stored MRHConsult value matches no option, the radio list is left with nothing
        ' selected.
        li = rblMRHConsult.Items.FindByValue(_objCF.MRHConsult)
        If Not li Is Nothing Then
            li.Selected = True
        End If

        rtpSearchBegan.SelectedDate = _objCF.SearchStartedAt
        rtpSearchEnded.SelectedDate = _objCF.SearchEndedAt

        li = ddlCallTakenAt.Items.FindByValue(_objCF.CallTakenAt)
        If Not li Is Nothing Then
            li.Selected = True
        End If


        txtNote.Text = _objCF.AdditionalNotes

        ' Only an admin, or the user who recorded or took the call, keeps Submit and Delete
        ' enabled; anyone else sees the form read-only. For example, a non-admin who is neither of
        ' those two users gets both buttons disabled.
        Dim objUser As User = SessionVars.CurrentUser

        If objUser.Role <> "admin" AndAlso objUser.UserID <> _objCF.CallRecordedBy.UserID AndAlso objUser.UserID <> _objCF.CallTakenBy.UserID Then
            btnlDelete.Enabled = False
            btnSubmit.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Binds every list from one DataSet, adds blank "not chosen" entries, then either sets
    ''' defaults for a new form or locks the fields of an existing one.
    ''' </summary>
    Private Sub LoadLists()
        Dim ds As DataSet
        ds = callFormProvider.GetCallFormLists
        Dim dvMU, dvRR, dvNF, dvHP As DataView
        'ugh with no ctools table and inactive entries we return everything that is active but if something inactive is already called
        'then we force it into the list.....
        'alternative is to query again.....

        dvMU = ds.Tables("medicunit").DefaultView
        ' Keeps active rows plus the row the form already points to, so an inactive unit still
        ' shows when it is stored. For example, MedicUnitID 7 gives "Active = 1 or MedicUnitID =
        ' 7", which keeps unit 7 even when it is inactive.
        dvMU.RowFilter = "Active = 1 or MedicUnitID = " & _objCF.MedicUnitID
        ddlMedicUnit.DataSource = dvMU
        ddlMedicUnit.DataTextField = "AlsUnit"
        ddlMedicUnit.DataValueField = "MedicUnitID"

        dvNF = ds.Tables("nfreason").DefaultView
        dvNF.RowFilter = "Active = 1 or NFReasonID = " & _objCF.NFReasonID
        ddlNotFoundReason.DataSource = dvNF
        ddlNotFoundReason.DataTextField = "NFReason"
        ddlNotFoundReason.DataValueField = "NFReasonID"


        dvRR = ds.Tables("callreason").DefaultView
        dvRR.RowFilter = "Active = 1 or CallReasonID = " & _objCF.CallReasonID
        ddlRequestReason.DataSource = dvRR
        ddlRequestReason.DataTextField = "callreason"
        ddlRequestReason.DataValueField = "callreasonID"


        'users...
        'not sure what the best way to handle here is-show all active and those on the form
        ddlRecordedBy.DataSource = ds.Tables("user")
        ' The user and call-station lists are bound to their full tables without any active
        ' filter.
        ddlRecordedBy.DataTextField = "fullname"
        ddlRecordedBy.DataValueField = "userid"

        ddlTakenBy.DataSource = ds.Tables("user")
        ddlTakenBy.DataTextField = "fullname"
        ddlTakenBy.DataValueField = "userid"

        'call station-need active and those on form or maybe just all of them
        ddlCallTakenAt.DataSource = ds.Tables("callstation")
        ddlCallTakenAt.DataTextField = "callstation"
        ddlCallTakenAt.DataValueField = "callstationid"

        'hospitals
        dvHP = ds.Tables("hospital").DefaultView
        dvHP.RowFilter = "Active = 1 or HospitalID = " & _objCF.HospitalID
        ddlHospital.DataSource = dvHP
        ddlHospital.DataTextField = "hospital"
        ddlHospital.DataValueField = "hospitalid"

        ' Page-level DataBind binds all the lists at once. It has to come before the Insert calls
        ' below, because binding again would replace the inserted blank items.
        DataBind()



        'always put the 'NA' fields in there - I need to called via find because sometimes it gets added during the filtering 
        'leading to duplciates
        ddlMedicUnit.Items.Insert(0, New ListItem("", -1))
        ' Each blank entry has value -1, which the validators read as nothing chosen because they
        ' test for values below 1. The medic unit list received its blank entry on the line just
        ' above.
        ddlHospital.Items.Insert(0, New ListItem("", -1))
        ddlNotFoundReason.Items.Insert(0, New ListItem("", -1))
        ddlCallTakenAt.Items.Insert(0, New ListItem("", -1))

        'set the defaults.....
        If Not _blnEdit Then

            ' Only new forms get a blank request reason, so in edit mode the stored reason is
            ' always one of the listed rows.
            ddlRequestReason.Items.Insert(0, New ListItem("", -1))
            ' The search start comes from the stored record, and the end defaults to the current
            ' server time.
            rtpSearchBegan.SelectedDate = _objCF.SearchStartedAt
            rtpSearchEnded.SelectedDate = DateTime.Now
            Dim li As ListItem
            ' On a new form, both "recorded by" and "taken by" default to the call's CallTakenBy
            ' user.
            li = ddlRecordedBy.Items.FindByValue(_objCF.CallTakenBy.UserID.ToString())
            If Not li Is Nothing Then
                li.Selected = True
            End If

            li = ddlTakenBy.Items.FindByValue(_objCF.CallTakenBy.UserID.ToString())
            If Not li Is Nothing Then
                li.Selected = True
            End If
            'ok I think the best thing to do here is if not admin everything is off and 
        Else
            ' In edit mode every field except the note is disabled, which matches btnSubmit_Click
            ' writing only AdditionalNotes when editing.
            rtpSearchBegan.Enabled = False
            rtpSearchEnded.Enabled = False
            ddlMedicUnit.Enabled = False
            ddlRequestReason.Enabled = False
            ddlHospital.Enabled = False
            ddlNotFoundReason.Enabled = False
            rblMRHConsult.Enabled = False
            ddlTakenBy.Enabled = False
            ddlCallTakenAt.Enabled = False
            ddlRecordedBy.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Requires exactly one of medic unit and hospital to be chosen. For example, unit 5 with
    ''' hospital -1 is valid, both at -1 is invalid, and unit 5 with hospital 2 is invalid; the
    ''' string values are converted to numbers for each comparison.
    ''' </summary>
    Protected Sub rvMedicUnit_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles rvMedicUnit.ServerValidate
        If (ddlMedicUnit.SelectedValue < 1) AndAlso (ddlHospital.SelectedValue < 1) Then
            args.IsValid = False
            'can't have both
        ElseIf (ddlMedicUnit.SelectedValue > 0) AndAlso (ddlHospital.SelectedValue > 0) Then
            args.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' An MRH consult answer is required only when a medic unit is chosen; hospital-only forms pass
    ''' without one.
    ''' </summary>
    Protected Sub cvMRHConsult_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvMRHConsult.ServerValidate
        If ddlMedicUnit.SelectedValue > 0 Then
            If rblMRHConsult.SelectedIndex = -1 Then
                args.IsValid = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fails when no end date is picked, or when the picked value does not parse back as a date
    ''' after its implicit conversion to a string.
    ''' </summary>
    Protected Sub cvSearchEnded_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvSearchEnded.ServerValidate
        Dim dt As DateTime
        Dim blnIsValid As Boolean
        If Not rtpSearchEnded.SelectedDate.HasValue Then
            args.IsValid = False
        Else
            blnIsValid = DateTime.TryParse(rtpSearchEnded.SelectedDate, dt)
            If Not blnIsValid Then
                args.IsValid = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Page.IsValid reflects the server validators above. In edit mode only the note is copied back
    ''' before saving.
    ''' </summary>
    Protected Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click

        If Me.Page.IsValid Then
            Try

                If Not _blnEdit Then
                    Dim objUP As New UserProvider()
                    ' The selected user values are parsed as Guids and looked up. A non-Guid value
                    ' throws, and the Catch below reports it.
                    _objCF.CallRecordedBy = objUP.GetUser(New Guid(ddlRecordedBy.SelectedValue))
                    _objCF.CallReasonID = ddlRequestReason.SelectedValue
                    _objCF.CallTakenAt = ddlCallTakenAt.SelectedValue
                    _objCF.CallTakenBy = objUP.GetUser(New Guid(ddlTakenBy.SelectedValue))
                    _objCF.MedicUnitID = ddlMedicUnit.SelectedValue

                    _objCF.HospitalID = ddlHospital.SelectedValue
                    ' MRHConsult is overwritten only when an option is chosen, so a hospital-only
                    ' form keeps the value it already had.
                    If rblMRHConsult.SelectedIndex <> -1 Then _objCF.MRHConsult = rblMRHConsult.SelectedValue
                    _objCF.NFReasonID = ddlNotFoundReason.SelectedValue
                    ' Every form saved through this new-entry path is marked as participant not
                    ' found.
                    _objCF.ParticipantFound = False
                    _objCF.SearchEndedAt = rtpSearchEnded.SelectedDate
                    _objCF.SearchStartedAt = rtpSearchBegan.SelectedDate
                End If

                _objCF.AdditionalNotes = txtNote.Text
                ' The same update call saves both new and edited forms. The close script is
                ' registered only when the save did not throw, and it runs in the browser after
                ' the response loads.
                callFormProvider.UpdateCallForm(_objCF)
                'close this window
                ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "mykey2", "CloseAndReset();", True)
            Catch ex As ThreadAbortException 'Normal - end button was clicked
            Catch ex As Exception
                lblMessage.Visible = True
                lblMessage.Text = "Error: " + ex.Message
                Dim handler As New ErrorHandler()
                handler.SendErrorEmail(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes by the ID of the form loaded in Page_Load, then registers a script that closes the
    ''' window and passes null to CloseAndRebind.
    ''' </summary>
    Protected Sub btnlDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnlDelete.Click
        Try
            callFormProvider.DeleteCallForm(_objCF.CallFormID)
            'close this window
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "mykey", "CloseAndRebind(null);", True)
        Catch ex As ThreadAbortException 'Normal - end button was clicked
        Catch ex As Exception
            ' A failed delete leaves the window open, shows the message on the page and passes the
            ' exception to ErrorHandler.
            lblMessage.Visible = True
            lblMessage.Text = "Error: " + ex.Message
            Dim handler As New ErrorHandler()
            handler.SendErrorEmail(ex)
        End Try
    End Sub

End Class
