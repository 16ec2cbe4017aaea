''' <summary>
''' Covers the registrant search page through one call's life: the page opens idle, Begin Call
''' creates a callform row and unlocks the search panel, each search is scored and recorded in
''' searchhistory, and Cancel Call or No Registrant Found ends the call. Because the search controls
''' are disabled until a call begins, most tests call BeginCall first. Results are checked through
''' the PolstFormView buttons, which stay disabled while a participant's score is too low. The name
''' boxes are also tested as callbacks whose argument joins an item offset and the typed text with a
''' bar.
''' </summary>
Public Class SearchRegistrantsTests

    <Fact>
    Public Sub OpensWithTheSearchAndTheCallEndingButtonsDisabled()
        Dim b As New Browser()
        b.Open("Apps/SearchRegistrants.aspx")
        Assert.True(b.Disabled("pnlSearch"))
        Assert.True(b.Disabled("btnCancelCall"))
        Assert.True(b.Disabled("btnNoRegistrantFound"))
        Assert.False(b.Disabled("btnBeginCall"))
    End Sub

    <Fact>
    Public Sub BeginCallCreatesTheCallAndDisablesTheMenu()
        Dim b As New Browser()
        Dim id As String = b.BeginCall()
        ' A new call has no search yet, shown by SearchHistoryID -1, and the menu stays disabled
        ' while the call is open.
        Assert.Equal("-1", Browser.Sql("SELECT SearchHistoryID FROM callform WHERE CallFormID = " & id))
        Assert.False(b.Disabled("pnlSearch"))
        Assert.StartsWith("Call began at", b.Text("lblCurrentCall"))
        Assert.True(b.Disabled("mnuMain"))
    End Sub

    <Fact>
    Public Sub SearchScoresTheParticipantsAndLinksTheSearchToTheCall()
        Dim b As New Browser()
        Dim id As String = b.BeginCall()
        ' The lower-case last name still matches both Smiths, so the name comparison ignores case.
        b.Post("rcbLastName", "smith", "rcbFirstName", "John", "btnSearch", "Search")
        Assert.Equal("2 Matches", b.Text("lblMatches"))
        ' John Smith scores 4, below the 6 that enables his POLST data.
        Assert.Matches("PolstFormView\(1\)[^>]*disabled", b.Html)
        ' Expected age from the 1950 birth year, less one while today is before the birthday that
        ' the date below sets.
        Dim age As Integer = Date.Today.Year - 1950 - If(Date.Today < New Date(Date.Today.Year, 3, 14), 1, 0)
        Assert.Contains("<td>" & age & "</td>", b.Html)
        Dim history As String = Browser.Sql("SELECT SearchHistoryID FROM callform WHERE CallFormID = " & id)
        ' Criteria keeps the posted fields joined by bars in a fixed order, with the last name as
        ' typed and empty slots for fields not sent.
        Assert.Equal("smith|John|||||||||||||", Browser.Sql("SELECT Criteria FROM searchhistory WHERE SearchHistoryID = " & history))

        ' A matching SSN and gender lift participant 1's score, so his POLST button is enabled and
        ' he is listed before participant 2, who stays disabled.
        b.Post("txtSSN", "123456789", "rblGender", "M", "btnSearch", "Search")
        Assert.DoesNotMatch("PolstFormView\(1\)[^>]*disabled", b.Html)
        Assert.Matches("PolstFormView\(2\)[^>]*disabled", b.Html)
        Assert.True(b.Html.IndexOf("PolstFormView(1)") < b.Html.IndexOf("PolstFormView(2)"))
        ' Every search writes a new history row and relinks the call to it.
        Assert.NotEqual(history, Browser.Sql("SELECT SearchHistoryID FROM callform WHERE CallFormID = " & id))
    End Sub

    <Fact>
    Public Sub AnApproximateAgeMatchesBirthYearsInAThreeYearWindow()
        Dim b As New Browser()
        b.BeginCall()
        ' John Smith was born in 1950 and Mary Smith in 1948.
        b.Post("txtAge", CStr(Date.Today.Year - 1950), "btnSearch", "Search")
        ' An age gives a birth year Y; Y of 1950 matches alone because 1948 lies two years away,
        ' while the second search's Y of 1947 takes in 1948 and leaves out 1950, three years off.
        Assert.Equal("1 Matches", b.Text("lblMatches"))
        Assert.Contains("PolstFormView(1)", b.Html)
        b.Post("txtAge", CStr(Date.Today.Year - 1947), "btnSearch", "Search")
        Assert.Contains("PolstFormView(2)", b.Html)
        Assert.DoesNotContain("PolstFormView(1)", b.Html)
    End Sub

    <Theory>
    <InlineData("txtAge", "abc", "Age must be")>
    <InlineData("txtSSN", "12345", "SSN must be")>
    <InlineData("txtZip", "9720", "Zip must be")>
    Public Sub ABadAgeSsnOrZipStopsAtItsValidator(ByVal field As String, ByVal value As String, ByVal message As String)
        Dim b As New Browser()
        b.BeginCall()
        ' The row count before the post shows whether a refused search still wrote history.
        Dim searches As String = Browser.Sql("SELECT COUNT(*) FROM searchhistory")
        b.Post("rcbLastName", "Smith", field, value, "btnSearch", "Search")
        Assert.Contains(message, b.Html)
        Assert.DoesNotContain("Matches", b.Html)
        Assert.Equal(searches, Browser.Sql("SELECT COUNT(*) FROM searchhistory"))
    End Sub

    <Fact>
    Public Sub LastNamesAreSuggestedWhileTyping()
        Dim b As New Browser()
        b.BeginCall()
        ' A callback argument is the offset of items already loaded and the typed text, joined by
        ' a bar; the reply ends with the item names, one per line.
        Assert.EndsWith("Items <b>1</b>-<b>2</b> out of <b>2</b>" & vbLf & "Smith", b.Callback("rcbLastName", "0|Sm"))
        ' The typed apostrophe and lower case still find O'Brien.
        Assert.EndsWith(vbLf & "O'Brien", b.Callback("rcbLastName", "0|o'"))
        Assert.EndsWith("No matches" & vbLf, b.Callback("rcbLastName", "0|Zz"))
        ' The next batch starts after the items that the combo already holds.
        Assert.EndsWith("Items <b>1</b>-<b>4</b> out of <b>4</b>" & vbLf & "Smith", b.Callback("rcbLastName", "2|"))
    End Sub

    <Fact>
    Public Sub FirstNamesAreLimitedToTheTypedLastName()
        Dim b As New Browser()
        b.BeginCall()
        ' The last name box's value is sent along and limits the first names offered.
        Assert.EndsWith(vbLf & "John" & vbLf & "Mary", b.Callback("rcbFirstName", "0|", "rcbLastName", "Smith"))
        Assert.EndsWith(vbLf & "Patrick", b.Callback("rcbFirstName", "0|P", "rcbLastName", "O'Brien"))
        Assert.EndsWith("No matches for last name" & vbLf, b.Callback("rcbFirstName", "0|P", "rcbLastName", "Smith"))
        ' With no last name every first name is offered, four in all.
        Assert.Contains("out of <b>4</b>", b.Callback("rcbFirstName", "0|", "rcbLastName", ""))
    End Sub

    <Fact>
    Public Sub ResetClearsTheFieldsAndHidesTheGrid()
        Dim b As New Browser()
        b.BeginCall()
        b.Post("rcbLastName", "Smith", "txtCity", "Portland", "rblGender", "F", "btnSearch", "Search")
        Assert.Contains("Matches", b.Html)
        b.Post("btnReset", "Reset")
        Assert.DoesNotContain("Matches", b.Html)
        ' Reset removes the value attributes and returns gender to its first option.
        Assert.False(b.Tag("rcbLastName").ContainsKey("value"))
        Assert.False(b.Tag("txtCity").ContainsKey("value"))
        Assert.True(b.Tag("rblGender_0").ContainsKey("checked"))
    End Sub

    <Fact>
    Public Sub CancelCallEndsTheCallAndResetsThePage()
        Dim b As New Browser()
        Dim id As String = b.BeginCall()
        ' Another user who posts this call's ID neither links a search to it nor cancels it.
        Dim other As New Browser()
        other.BeginCall("carol")
        other.Post("txtCallFormID", id, "rcbLastName", "Smith", "btnSearch", "Search")
        Assert.Equal("Error: Call form " & id & " was not taken by you.", other.Text("lblMessage"))
        ' Cancelling another user's call leaves it open: SearchHistoryID stays -1 and
        ' SearchEndedAt stays empty.
        other.Post("txtCallFormID", id, "btnCancelCall", "Cancel Call")
        Assert.Equal("-1|", Browser.Sql("SELECT SearchHistoryID, SearchEndedAt FROM callform WHERE CallFormID = " & id))
        b.Post("rcbLastName", "Smith", "btnCancelCall", "Cancel Call")
        ' After cancelling, the page forgets the call by returning the ID box to -1 and locks the
        ' search panel again.
        Assert.Equal("-1", b.Tag("txtCallFormID")("value"))
        Assert.NotEmpty(Browser.Sql("SELECT SearchEndedAt FROM callform WHERE CallFormID = " & id))
        Assert.True(b.Disabled("pnlSearch"))
        Assert.False(b.Tag("rcbLastName").ContainsKey("value"))
        Assert.False(b.Disabled("mnuMain"))
    End Sub

    <Fact>
    Public Sub NoRegistrantFoundEndsTheCallAndOpensItsCallForm()
        Dim b As New Browser()
        Dim id As String = b.BeginCall()
        Assert.Equal("NoRegistrantFound();", b.Tag("btnNoRegistrantFound")("onclick"))
        ' The button only runs script; the window it opens reads the call ID from the ID box's
        ' current value.
        Assert.Contains("window.open('Forms/NPF/CallForm.aspx?cfid=' + document.getElementById('" & b.Tag("txtCallFormID")("id") & "').value", b.Html)
        b.Post("btnNoRegistrantFound", "No Registrant Found")
        ' The post copies the ended call's ID into txtNPFCallFormID.
        Assert.Equal(id, b.Tag("txtNPFCallFormID")("value"))
        Assert.NotEmpty(Browser.Sql("SELECT SearchEndedAt FROM callform WHERE CallFormID = " & id))
        b.Open("Apps/Forms/NPF/CallForm.aspx?cfid=" & id)
        Assert.Contains("btnSubmit", b.Html)
    End Sub

    <Fact>
    Public Sub PolstDataOpensTheParticipantsRecord()
        Dim b As New Browser()
        b.BeginCall()
        b.Post("txtRegistryID", "R1003", "btnSearch", "Search")
        ' Searching by registry ID alone gives participant 3 an enabled POLST button.
        Assert.Contains("<input type='button' onclick='javascript:PolstFormView(3)' style='font-size: 10px' value='Polst Data' title='POLST Data' />", b.Html)
        Assert.Contains("window.open('Forms/PolstFormView.aspx?pid=' + pid", b.Html)
        b.Open("Apps/Forms/PolstFormView.aspx?pid=3")
        ' The apostrophe in the name comes back HTML-encoded.
        Assert.Contains("O&#39;Brien", b.Html)
    End Sub

End Class
