Imports System.Text.RegularExpressions
Imports Polst.Model

Namespace Polst.BusinessLogic

    ''' <summary>
    ''' Matches active participants against search criteria by a point score, and reads participant
    ''' rows for the pages. SearchParticipants loads every active row and adds points through Same,
    ''' SameNumber and Digits. It keeps the rows that score, sorts them best first, then writes a
    ''' searchhistory row and returns its ID with the results.
    ''' </summary>
    Public Class ParticipantProvider

        ''' <summary>Age in whole years today.</summary>
        Public Function ExactAge(ByVal dob As Date) As Integer
            ' Subtracts a year when this year's birthday has not come yet. For someone born in
            ' June and checked in March 24 years on, the first guess is 24. Today minus 24 years
            ' falls in March of the birth year, which is before the June birthday, so the age is
            ' 23.
            Dim age As Integer = Date.Today.Year - dob.Year
            If dob.Date > Date.Today.AddYears(-age) Then age -= 1
            Return age
        End Function

        ''' <summary>
        ''' Scores every active participant against the criteria: 2 points each for last and first
        ''' name, 6 each for registry id and SSN, 1 for each other field that matches. Returns those
        ''' that score, best first, and records the search in the search history.
        ''' </summary>
        Public Function SearchParticipants(ByVal lastName As String, ByVal firstName As String, ByVal middleName As String, ByVal registryID As String, _
                                           ByVal birthMonth As String, ByVal birthDay As String, ByVal birthYear As String, ByVal approxAge As String, _
                                           ByVal ssn As String, ByVal genderID As String, ByVal address As String, ByVal city As String, _
                                           ByVal county As String, ByVal state As String, ByVal zip As String, ByVal user As User) As ParticipantSearchResults
            Dim results As New ParticipantSearchResults()
            For Each row As DataRow In Db.Table("SELECT * FROM participant WHERE Active = 1").Rows
                ' A null DOB gives Nothing, and then birth month, day, year and approximate age
                ' add no points.
                Dim dob As Date? = If(IsDBNull(row("DOB")), CType(Nothing, Date?), CDate(row("DOB")))
                ' Worked example: matching last and first names give 2×2 = 4, a matching SSN adds
                ' 6 and a matching city adds 1, for 11. Digits strips non-digits on both sides, so
                ' "123-45-6789" matches "123456789".
                Dim score As Integer = 2 * (Same(row("LastName"), lastName) + Same(row("FirstName"), firstName)) + _
                    6 * (Same(Digits(row("RegistryID")), Digits(registryID)) + Same(Digits(row("SSN")), Digits(ssn))) + _
                    Same(row("MiddleName"), middleName) + Same(row("GenderID"), genderID) + Same(row("Address"), address) + _
                    Same(row("City"), city) + Same(row("County"), county) + Same(row("State"), state) + Same(row("Zip"), zip)
                If dob.HasValue Then
                    score += SameNumber(dob.Value.Month, birthMonth) + SameNumber(dob.Value.Day, birthDay) + SameNumber(dob.Value.Year, birthYear)
                    ' The three-year birth-year window of an approximate age, as the search page describes it.
                    If IsNumeric(approxAge) Then
                        ' With approxAge 40, high is this year minus 39, so birth years from this
                        ' year minus 41 through this year minus 39 each add a point.
                        Dim high As Integer = Date.Now.Year - CInt(approxAge) + 1
                        If dob.Value.Year <= high AndAlso dob.Value.Year >= high - 2 Then score += 1
                    End If
                End If
                ' Rows scoring zero are dropped, so blank criteria return an empty list but still
                ' record a history row.
                If score > 0 Then
                    results.Results.Add(New SearchResult With {.ParticipantId = CInt(row("ParticipantID")), .Score = score, _
                        .RegistryID = row("RegistryID").ToString(), .LastName = row("LastName").ToString(), .FirstName = row("FirstName").ToString(), _
                        .MiddleName = row("MiddleName").ToString(), .DOB = dob, .City = row("City").ToString(), .State = row("State").ToString()})
                End If
            Next
            ' Sorts descending by score. List.Sort is not stable, so rows with equal scores may
            ' come in any order.
            results.Results.Sort(Function(a, b) b.Score.CompareTo(a.Score))

            ' Stores the fifteen criteria joined by "|" in parameter order; a Nothing criterion
            ' joins as an empty value.
            Dim criteria As String = String.Join("|", lastName, firstName, middleName, registryID, birthMonth, birthDay, birthYear, approxAge, _
                                                 ssn, genderID, address, city, county, state, zip)
            results.SearchHistoryId = CInt(Db.Execute("INSERT INTO searchhistory (UserID, SearchedAt, Criteria) VALUES (@p0, @p1, @p2) RETURNING SearchHistoryID", _
                                                      user.UserID.ToString(), Date.Now, criteria))
            Return results
        End Function

        ''' <summary>1 when the criterion is given and equals the value, ignoring case; else 0.</summary>
        Private Function Same(ByVal value As Object, ByVal criterion As String) As Integer
            ' Both sides are trimmed and compared ordinally ignoring case, so "Smith " matches
            ' "smith". A blank criterion or a null column scores 0.
            If String.IsNullOrEmpty(criterion) OrElse IsDBNull(value) Then Return 0
            Return If(String.Equals(CStr(value).Trim(), criterion.Trim(), StringComparison.OrdinalIgnoreCase), 1, 0)
        End Function

        Private Function SameNumber(ByVal value As Integer, ByVal criterion As String) As Integer
            ' A non-numeric or blank criterion scores 0; "07" parses to 7, so it matches month 7.
            Return If(IsNumeric(criterion) AndAlso CInt(criterion) = value, 1, 0)
        End Function

        Private Function Digits(ByVal value As Object) As String
            ' Nothing and DBNull become "" before the non-digits are stripped.
            Return Regex.Replace(If(IsDBNull(value) OrElse value Is Nothing, "", CStr(value)), "\D", "")
        End Function

        ''' <summary>Last and first names of the active participants, for the name suggestions.</summary>
        Public Function GetParticipantNames() As DataTable
            Return Db.Table("SELECT LastName AS lastname, FirstName AS firstname FROM participant WHERE Active = 1 ORDER BY LastName, FirstName")
        End Function

        ''' <summary>
        ''' Returns an empty table when no participant has the ID; inactive participants are
        ''' included, since there is no Active filter.
        ''' </summary>
        Public Function GetParticipant(ByVal participantID As Integer) As DataTable
            Return Db.Table("SELECT * FROM participant WHERE ParticipantID = @p0", participantID)
        End Function

    End Class

End Namespace
