Imports Polst.Model

Namespace Polst.BusinessLogic

    ''' <summary>
    ''' Reads, creates, updates and deletes rows of the callform table through Db, and turns a row
    ''' into a CallForm whose two users are loaded by UserProvider. NewCallForm inserts only the
    ''' start time and the user, then reads the row back through GetCallForm, so the caller gets the
    ''' row as stored. UpdateCallForm writes every column from the form at once. CancelCallForm only
    ''' stamps the end time. GetCallForms derives each call's result label in SQL from the same
    ''' columns the form holds.
    ''' </summary>
    Public Class CallFormProvider

        ''' <summary>
        ''' Throws ArgumentException when no row has the ID. SearchEndedAt and AdditionalNotes are
        ''' read only when not DBNull, so otherwise they keep Nothing; every other column is
        ''' converted directly.
        ''' </summary>
        Public Function GetCallForm(ByVal callFormID As Integer) As CallForm
            Dim dt As DataTable = Db.Table("SELECT * FROM callform WHERE CallFormID = @p0", callFormID)
            If dt.Rows.Count = 0 Then Throw New ArgumentException("Call form " & callFormID & " does not exist.")
            Dim row As DataRow = dt.Rows(0)
            Dim users As New UserProvider()
            Dim cf As New CallForm()
            cf.CallFormID = CInt(row("CallFormID"))
            cf.SearchStartedAt = CDate(row("SearchStartedAt"))
            If Not IsDBNull(row("SearchEndedAt")) Then cf.SearchEndedAt = CDate(row("SearchEndedAt"))
            ' Each user column holds a GUID as text, parsed back with New Guid; GetUser returns
            ' Nothing for an ID with no users row.
            cf.CallTakenBy = users.GetUser(New Guid(CStr(row("CallTakenBy"))))
            cf.CallRecordedBy = users.GetUser(New Guid(CStr(row("CallRecordedBy"))))
            cf.CallTakenAt = CInt(row("CallTakenAt"))
            cf.CallReasonID = CInt(row("CallReasonID"))
            cf.MedicUnitID = CInt(row("MedicUnitID"))
            cf.HospitalID = CInt(row("HospitalID"))
            cf.NFReasonID = CInt(row("NFReasonID"))
            cf.MRHConsult = CStr(row("MRHConsult"))
            cf.ParticipantFound = CBool(row("ParticipantFound"))
            If Not IsDBNull(row("AdditionalNotes")) Then cf.AdditionalNotes = CStr(row("AdditionalNotes"))
            cf.SearchHistoryID = CInt(row("SearchHistoryID"))
            Return cf
        End Function

        ''' <summary>Begins a call: the user both takes and records it.</summary>
        Public Function NewCallForm(ByVal user As AspnetUser, ByVal startedAt As Date) As CallForm
            ' The one @p1 value fills both CallTakenBy and CallRecordedBy. RETURNING hands back
            ' the new CallFormID as the scalar that Execute returns. Db stores startedAt as
            ' "yyyy-MM-dd HH:mm:ss" text.
            Dim id As Object = Db.Execute("INSERT INTO callform (SearchStartedAt, CallTakenBy, CallRecordedBy) VALUES (@p0, @p1, @p1) RETURNING CallFormID", _
                                          startedAt, user.UserID.ToString())
            Return GetCallForm(CInt(id))
        End Function

        Public Sub UpdateCallForm(ByVal form As CallForm)
            ' Values bind by position: CallFormID is @p0 in the WHERE, and the columns take @p1 to
            ' @p13 in list order, so reordering either list writes values into the wrong columns.
            ' ParticipantFound goes in as 1 or 0, matching the "= 1" test in GetCallForms. Both
            ' users must be set, since their UserID is read.
            Db.Execute("UPDATE callform SET SearchStartedAt = @p1, SearchEndedAt = @p2, CallTakenBy = @p3, CallRecordedBy = @p4, CallTakenAt = @p5, " & _
                       "CallReasonID = @p6, MedicUnitID = @p7, HospitalID = @p8, NFReasonID = @p9, MRHConsult = @p10, ParticipantFound = @p11, " & _
                       "AdditionalNotes = @p12, SearchHistoryID = @p13 WHERE CallFormID = @p0", _
                       form.CallFormID, form.SearchStartedAt, form.SearchEndedAt, form.CallTakenBy.UserID.ToString(), form.CallRecordedBy.UserID.ToString(), _
                       form.CallTakenAt, form.CallReasonID, form.MedicUnitID, form.HospitalID, form.NFReasonID, form.MRHConsult, _
                       If(form.ParticipantFound, 1, 0), form.AdditionalNotes, form.SearchHistoryID)
        End Sub

        ''' <summary>Ends the search now, unless it has ended already. The form stays for the NPF call form.</summary>
        Public Sub CancelCallForm(ByVal form As CallForm)
            ' Returning early keeps the first end time, so a second cancel changes nothing.
            If form.SearchEndedAt.HasValue Then Exit Sub
            form.SearchEndedAt = Date.Now
            Db.Execute("UPDATE callform SET SearchEndedAt = @p1 WHERE CallFormID = @p0", form.CallFormID, form.SearchEndedAt)
        End Sub

        Public Sub DeleteCallForm(ByVal callFormID As Integer)
            ' An ID with no row deletes nothing and raises no error.
            Db.Execute("DELETE FROM callform WHERE CallFormID = @p0", callFormID)
        End Sub

        ''' <summary>Every entry of the call form's lists, active or not; the page filters them.</summary>
        Public Function GetCallFormLists() As DataSet
            Dim ds As New DataSet()
            ' Each table is named after its source, so callers can read it by name, for example
            ' ds.Tables("hospital"). The user list takes only UserID and FullName, sorted by name.
            For Each name As String In New String() {"medicunit", "nfreason", "callreason", "callstation", "hospital", "user"}
                Dim dt As DataTable = Db.Table(If(name = "user", "SELECT UserID, FullName FROM users ORDER BY FullName", "SELECT * FROM " & name))
                dt.TableName = name
                ds.Tables.Add(dt)
            Next
            Return ds
        End Function

        ''' <summary>The calls begun in the last daysToGet days, for the call forms list.</summary>
        Public Function GetCallForms(ByVal daysToGet As Integer) As DataTable
            ' The CASE arms are tried in order. A call that was cancelled but has CallTakenAt 3
            ' and no participant found shows "Registrant Not Found", not "Cancelled". The default
            ' CallTakenAt of -1 fails the "> 0" test. The cutoff date is bound as sortable text,
            ' so the ">=" compares correctly. The LEFT JOIN keeps calls whose user row is missing,
            ' with a null name.
            Return Db.Table("SELECT c.CallFormID, c.SearchStartedAt, u.FullName AS CallTakenBy, c.ParticipantID, " & _
                            "CASE WHEN c.ParticipantFound = 1 THEN 'Registrant Found' WHEN c.CallTakenAt > 0 THEN 'Registrant Not Found' " & _
                            "WHEN c.SearchEndedAt IS NOT NULL THEN 'Cancelled' ELSE 'In Progress' END AS Result " & _
                            "FROM callform c LEFT JOIN users u ON u.UserID = c.CallTakenBy WHERE c.SearchStartedAt >= @p0 ORDER BY c.CallFormID", _
                            Date.Now.AddDays(-daysToGet))
        End Function

    End Class

End Namespace
