''' <summary>
''' Exercises the call list page, where a number of days chooses which calls are listed and each row
''' links onward or can be deleted. OpenList loads the page and posts a day count, returning the
''' Browser so a test can keep posting to the same page. Rebinding runs through postbacks aimed at
''' RadAjaxManager1 with the argument Rebind or RebindAndNavigate, the same postback the page's
''' refreshGrid script sends, so tests send it directly instead of through a popup. The last test
''' also checks that page errors are shown and written as mail files under the site's App_Data
''' folder.
''' </summary>
Public Class CallFormsTests

    Private Function OpenList(Optional ByVal days As String = "7") As Browser
        Dim b As New Browser()
        b.Open("Apps/Search/CallForms.aspx")
        b.Post("txtDaysToGet", days, "btnGetCallForms", "Get Call Forms")
        Return b
    End Function

    <Fact>
    Public Sub GetCallFormsListsTheCallsOfTheLastDays()
        Dim b As Browser = OpenList("1")
        Assert.Contains("<td>3</td>", b.Html)
        Assert.DoesNotContain("<td>2</td>", b.Html)
        Assert.DoesNotContain(">Participant<", b.Html)
        ' A one-day window lists call 3 but not call 2; widening it to seven days on the same page
        ' brings call 2 in.
        b.Post("txtDaysToGet", "7", "btnGetCallForms", "Get Call Forms")
        Assert.Contains("<td>2</td>", b.Html)
    End Sub

    <Theory>
    <InlineData("", "Enter a number of days.")>
    <InlineData("400", "Days must be a whole number from 1 to 365.")>
    Public Sub TheDaysAreRequiredAndInRange(ByVal days As String, ByVal message As String)
        ' A blank value hits the required check and 400 the range check, each with its own
        ' message.
        Assert.Contains(message, OpenList(days).Html)
    End Sub

    <Fact>
    Public Sub TheResultLinksToTheCallFormOrToThePolstData()
        Dim b As Browser = OpenList()
        ' A found call passes its call ID, 1 and the participant ID, a not-found call its ID and
        ' 0, and EditCallForm uses that flag to open either the POLST view by participant or the
        ' call form by call ID.
        Assert.Contains("<a href='javascript:EditCallForm(1,1,1)' title='View Call Form' style=""color: #284775"" onmouseover=""this.style.cursor='pointer'"">Registrant Found</a>", b.Html)
        Assert.Contains("<a href='javascript:EditCallForm(2,0)' title='View Call Form' style=""color: #284775"" onmouseover=""this.style.cursor='pointer'"">Registrant Not Found</a>", b.Html)
        ' A cancelled call is shown as plain text, with no link.
        Assert.Contains("<td>Cancelled</td>", b.Html)
        Assert.Contains("if (found) window.open('../Forms/PolstFormView.aspx?pid=' + pid", b.Html)
        Assert.Contains("else window.open('../Forms/NPF/CallForm.aspx?cfid=' + cfid", b.Html)
        Dim id As String = New Browser().BeginCall()
        b = OpenList()
        ' FieldName gives the posted name of the ajax manager, the target refreshGrid posts to;
        ' the call begun after the list loaded appears only after this rebind, marked In Progress.
        b.Post("__EVENTTARGET", b.FieldName("RadAjaxManager1"), "__EVENTARGUMENT", "RebindAndNavigate")
        Assert.Contains("<td>" & id & "</td>", b.Html)
        Assert.Contains("<td>In Progress</td>", b.Html)
    End Sub

    <Fact>
    Public Sub TheDeleteButtonDeletesTheCallAndRebinds()
        Dim id As String = New Browser().BeginCall()
        Dim b As Browser = OpenList()
        b.Post("__EVENTTARGET", b.FieldName("RadAjaxManager1"), "__EVENTARGUMENT", "RebindAndNavigate")
        ' The lazy match takes the first delete image button after the cell holding the new call's
        ' ID, so the button of that row is the one pressed.
        Dim button As String = Regex.Match(b.Html, "<td>" & id & "</td>.*?name=""([^""]*btniDelete)""", RegexOptions.Singleline).Groups(1).Value
        ' An image button click is posted as its name with .x and .y coordinates.
        b.Post(button & ".x", "5", button & ".y", "5")
        Assert.DoesNotContain("<td>" & id & "</td>", b.Html)
        Assert.Equal("0", Browser.Sql("SELECT COUNT(*) FROM callform WHERE CallFormID = " & id))
    End Sub

    <Fact>
    Public Sub RefreshGridRebindsOrShowsTheLastPage()
        ' A recursive CTE inserts twelve calls started now and owned by admin, pushing the newest
        ' call off the page first shown.
        Browser.Sql("WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 12) " & _
                    "INSERT INTO callform (SearchStartedAt, CallTakenBy, CallRecordedBy) SELECT datetime('now', 'localtime'), UserID, UserID FROM n, users WHERE UserName = 'admin'")
        Dim last As String = Browser.Sql("SELECT MAX(CallFormID) FROM callform")
        Dim b As Browser = OpenList()
        ' Line endings are normalized so the check holds for CRLF or LF; a truthy argument selects
        ' RebindAndNavigate and a null one Rebind.
        Assert.Contains("refreshGrid(arg) {" & vbLf & "            __doPostBack('ctl00$ContentPlaceHolder1$RadAjaxManager1', arg ? 'RebindAndNavigate' : 'Rebind');", b.Html.Replace(vbCrLf, vbLf))
        Assert.DoesNotContain("<td>" & last & "</td>", b.Html)
        ' RebindAndNavigate moves to the page holding the newest call.
        b.Post("__EVENTTARGET", b.FieldName("RadAjaxManager1"), "__EVENTARGUMENT", "RebindAndNavigate")
        Assert.Contains("<td>" & last & "</td>", b.Html)
        Browser.Sql("DELETE FROM callform WHERE CallFormID = " & last)
        ' A plain Rebind stays on the current page: the deleted call is gone and call 1 is still
        ' not shown.
        b.Post("__EVENTTARGET", b.FieldName("RadAjaxManager1"), "__EVENTARGUMENT", "Rebind")
        Assert.DoesNotContain("<td>" & last & "</td>", b.Html)
        Assert.DoesNotContain("<td>1</td>", b.Html)
        ' Getting the calls again starts over from the page holding call 1.
        b.Post("btnGetCallForms", "Get Call Forms")
        Assert.Contains("<td>1</td>", b.Html)
    End Sub

    <Fact>
    Public Sub EachPageShowsAndMailsItsErrors()
        Dim mail As New IO.DirectoryInfo(Environment.GetEnvironmentVariable("SITE_DIR") & "/App_Data/mail")
        Dim b As New Browser()
        b.Open("Apps/Forms/NPF/CallForm.aspx?cfid=99999")
        Assert.Equal("Error: Call form 99999 does not exist.", b.Text("lblMessage"))
        ' The newest mail file by write time must carry the error text as its subject.
        Assert.Contains("Subject: Error: Call form 99999 does not exist.", IO.File.ReadAllText(mail.GetFiles().OrderBy(Function(f) f.LastWriteTime).Last().FullName))

        b.BeginCall()
        ' The search page shows the same kind of message for an unknown call ID.
        b.Post("txtCallFormID", "99998", "rcbLastName", "Smith", "btnSearch", "Search")
        Assert.Equal("Error: Call form 99998 does not exist.", b.Text("lblMessage"))
        Dim count As Integer = mail.GetFiles().Length
        ' A day count that is not a number writes exactly one more mail file.
        OpenList("many")
        Assert.Equal(count + 1, mail.GetFiles().Length)
    End Sub

End Class
