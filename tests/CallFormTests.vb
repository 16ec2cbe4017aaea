''' <summary>
''' Drives the call form page through a Browser helper and checks both the rendered HTML and the
''' callform table after each step. Most tests start from OpenNewCall, which begins a call, ends it
''' as No Registrant Found and opens its form, so the form under test belongs to a call whose search
''' has ended. ValidCall is split into the alternating name and value arguments that Post takes and
''' serves as the known-good submission. Later tests build on the row it saves to check locking, who
''' may change a call, and deletion.
''' </summary>
Public Class CallFormTests
    ''' <summary>
    ''' Every value here passes the server checks; no medic unit is sent, so the hospital alone
    ''' meets the rule of one or the other.
    ''' </summary>
    Private Const ValidCall As String = "ddlHospital|2|ddlNotFoundReason|1|ddlRequestReason|2|ddlCallTakenAt|1|txtNote|Called back|btnSubmit|Submit"

    ''' <summary>Begins a call as the user, ends it with No Registrant Found and opens its call form.</summary>
    Private Function OpenNewCall(ByVal b As Browser, Optional ByVal user As String = "admin") As String
        Dim id As String = b.BeginCall(user)
        ' Posting No Registrant Found sets the call's SearchEndedAt before the form is opened.
        b.Post("btnNoRegistrantFound", "No Registrant Found")
        b.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id)
        Return id
    End Function

    Private Function Summary(ByVal b As Browser) As String
        ' Singleline lets the lazy group span line breaks and stop at the first closing div; when
        ' the page has no summary the group is empty, so the result is an empty string rather than
        ' an error.
        Return Regex.Match(b.Html, "id=""ValidationSummary1""[^>]*>(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub ANewCallShowsTheActiveListsAndItsDefaults()
        Dim b As New Browser()
        Dim id As String = b.BeginCall("carol")
        ' The hospital is set in the table rather than through the form, so the page must read it
        ' from the stored row and the list must show its name.
        Browser.Sql("UPDATE callform SET HospitalID = 3 WHERE CallFormID = " & id)
        b.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id)
        Assert.Matches("<select name=""ddlMedicUnit""[^>]*>\s*<option value=""-1""></option>\s*<option value=""1"">Medic 1</option>\s*<option value=""2"">Medic 2</option>\s*</select>", b.Html)
        Assert.Contains(">Old County Hospital</option>", b.Html)
        Assert.Matches("<select name=""ddlRequestReason""[^>]*>\s*<option[^>]*value=""-1"">", b.Html)
        ' The begin time is echoed from the stored row, while the end time defaults to today.
        Assert.Equal(Browser.Sql("SELECT SearchStartedAt FROM callform WHERE CallFormID = " & id), b.Tag("rtpSearchBegan")("value"))
        Assert.StartsWith(Date.Today.ToString("yyyy-MM-dd"), b.Tag("rtpSearchEnded")("value"))
        Assert.Equal("Carol Caller", b.Selected("ddlTakenBy"))
        Assert.Equal("Carol Caller", b.Selected("ddlRecordedBy"))
        Assert.DoesNotContain("btnlDelete", b.Html)
    End Sub

    <Fact>
    Public Sub ServerValidationRefusesEachBadInputWithItsMessage()
        Dim b As New Browser()
        Dim id As String = OpenNewCall(b)
        ' One post breaks every rule at once: both a unit and a hospital, a blank end time, no
        ' reasons or station, and a note one character over the 500 limit.
        b.Post("ddlMedicUnit", "1", "ddlHospital", "1", "rtpSearchEnded", "", "txtNote", New String("x"c, 501), "btnSubmit", "Submit")
        For Each message As String In {"Choose a medic unit or a hospital, not both.", "Answer MRH consult for a medic unit.", "Enter when the search ended.", _
                                        "Choose why no registrant was found.", "Choose the reason of the request.", "Choose the call station.", "Notes may be at most 500 characters."}
            Assert.Contains(message, Summary(b))
        Next
        ' With both lists cleared the same message still appears, so it covers neither as well as
        ' both, while the other corrected inputs drop their messages.
        b.Post("ddlMedicUnit", "-1", "ddlHospital", "-1", "rtpSearchEnded", "2026-01-01 10:00", "txtNote", "", "btnSubmit", "Submit")
        Assert.Contains("Choose a medic unit or a hospital, not both.", Summary(b))
        Assert.DoesNotContain("Answer MRH consult", Summary(b))
        Assert.DoesNotContain("Enter when the search ended.", Summary(b))
        Assert.DoesNotContain("Notes may be", Summary(b))
        ' CallTakenAt keeps -1, showing that a refused post saves nothing.
        Assert.Equal("-1", Browser.Sql("SELECT CallTakenAt FROM callform WHERE CallFormID = " & id))
    End Sub

    <Fact>
    Public Sub SubmitRecordsTheCallAndClosesTheWindow()
        Dim b As New Browser()
        Dim id As String = OpenNewCall(b)
        b.Post(ValidCall.Split("|"c))
        Assert.Contains("CloseAndReset();", b.Html)
        ' Traced from ValidCall: station 1, hospital 2, request reason 2, not-found reason 1, and
        ' MedicUnitID -1 because no unit was posted.
        Assert.Equal("1|2|2|1|-1|Called back", Browser.Sql("SELECT CallTakenAt, HospitalID, CallReasonID, NFReasonID, MedicUnitID, AdditionalNotes FROM callform WHERE CallFormID = " & id))
    End Sub

    <Fact>
    Public Sub ARecordedCallIsLockedAndOnlyItsTakerOrAnAdminMayChangeIt()
        Dim carol As New Browser()
        Dim id As String = OpenNewCall(carol, "carol")
        carol.Post(ValidCall.Split("|"c))
        carol.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id)
        Assert.Equal("St. Mary's", carol.Selected("ddlHospital"))
        ' Once recorded, the search times and hospital are locked, but the notes stay editable.
        Assert.True(carol.Disabled("rtpSearchBegan"))
        Assert.True(carol.Disabled("ddlHospital"))
        Assert.False(carol.Disabled("txtNote"))
        Assert.DoesNotContain("btnlDelete", carol.Html)
        carol.Post("ddlHospital", "1", "txtNote", "Called back twice", "btnSubmit", "Submit")
        ' The hospital stays 2 although 1 was posted; only the note changed.
        Assert.Equal("2|Called back twice", Browser.Sql("SELECT HospitalID, AdditionalNotes FROM callform WHERE CallFormID = " & id))

        Dim dave As New Browser()
        ' The user is taken from the query string; one who neither took the call nor is admin gets
        ' a disabled Submit.
        dave.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id & "&user=dave")
        Assert.True(dave.Disabled("btnSubmit"))
        Dim admin As New Browser()
        admin.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id & "&user=admin")
        Assert.False(admin.Disabled("btnSubmit"))
        Assert.False(admin.Disabled("btnlDelete"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheCallAndRebindsTheOpenersList()
        Dim b As New Browser()
        Dim id As String = OpenNewCall(b)
        b.Post(ValidCall.Split("|"c))
        b.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id)
        ' Posting the link's name as __EVENTTARGET is how a postback from the delete link is sent.
        b.Post("__EVENTTARGET", "btnlDelete")
        ' CloseAndRebind(null) reaches the opener's refreshGrid with a null argument, which the
        ' call list's script turns into a plain Rebind postback.
        Assert.Contains("CloseAndRebind(null);", b.Html)
        Assert.Contains("window.opener.refreshGrid(arg);", b.Html)
        Assert.Equal("0", Browser.Sql("SELECT COUNT(*) FROM callform WHERE CallFormID = " & id))
    End Sub

End Class
