Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Talks to the site that the test command started (SITE_URL) as a browser does: keeps its
''' cookies, and posts a page back with its form fields as the browser would send them, changed by
''' the test. Fields are named by control ID.
''' </summary>
Public Class Browser
    Public Shared ReadOnly Site As String = Environment.GetEnvironmentVariable("SITE_URL")
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public Property Url As String
    Public Property Html As String

    Public Function Open(ByVal path As String) As String
        Url = Site & path
        Html = _client.GetStringAsync(Url).Result
        Return Html
    End Function

    ''' <summary>Posts the page back: pairs of control ID (or __EVENTTARGET…) and value; a button's ID with any value clicks it.</summary>
    Public Function Post(ByVal ParamArray fields() As String) As String
        Html = Send(fields)
        Return Html
    End Function

    ''' <summary>An ASP.NET client callback to a control: the answer, the page staying as it was.</summary>
    Public Function Callback(ByVal controlID As String, ByVal argument As String, ByVal ParamArray fields() As String) As String
        Return Send(fields.Concat({"__CALLBACKID", FieldName(controlID), "__CALLBACKPARAM", argument}).ToArray())
    End Function

    Private Function Send(ByVal fields() As String) As String
        Dim values As Dictionary(Of String, String) = FormValues()
        For i As Integer = 0 To fields.Length - 1 Step 2
            values(FieldName(fields(i))) = fields(i + 1)
        Next
        Dim body As String = String.Join("&", values.Select(Function(kv) kv.Key & "=" & WebUtility.UrlEncode(kv.Value)))
        Dim response As HttpResponseMessage = _client.PostAsync(Url, New StringContent(body, Encoding.UTF8, "application/x-www-form-urlencoded")).Result
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The full name (ctl00$…$ID) of a control, as the page's fields and scripts give it.</summary>
    Public Function FieldName(ByVal id As String) As String
        If id.StartsWith("__") OrElse id.Contains("$") Then Return id
        Return Regex.Match(Html, "[""']((?:[^""'$]*\$)*" & Regex.Escape(id) & ")[""']").Groups(1).Value
    End Function

    ''' <summary>What the browser sends: enabled inputs (checked ones for radios), selects and text areas.</summary>
    Private Function FormValues() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)()
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim a As Dictionary(Of String, String) = Attributes(tag.Value)
            Dim type As String = If(a.ContainsKey("type"), a("type"), "text")
            If a.ContainsKey("name") AndAlso Not a.ContainsKey("disabled") AndAlso (type = "text" OrElse type = "hidden" OrElse (type = "radio" AndAlso a.ContainsKey("checked"))) Then
                values(a("name")) = If(a.ContainsKey("value"), a("value"), "")
            End If
        Next
        For Each tag As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim options As MatchCollection = Regex.Matches(tag.Groups(2).Value, "<option\b[^>]*>")
            Dim chosen = options.Cast(Of Match)().FirstOrDefault(Function(o) o.Value.Contains("selected="))
            If chosen Is Nothing AndAlso options.Count > 0 Then chosen = options(0)
            If chosen IsNot Nothing Then values(Attributes(tag.Groups(1).Value)("name")) = Attributes(chosen.Value)("value")
        Next
        For Each tag As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            values(Attributes(tag.Groups(1).Value)("name")) = WebUtility.HtmlDecode(tag.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
        Next
        Return values
    End Function

    Private Function Attributes(ByVal tag As String) As Dictionary(Of String, String)
        Return Regex.Matches(tag, "([\w-]+)=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
    End Function

    ''' <summary>The inner HTML of the element whose ID ends with the control ID.</summary>
    Public Function Text(ByVal id As String) As String
        Return Regex.Match(Html, "id=""(?:\w+_)?" & id & """[^>]*>(.*?)</", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>The opening tag of the element whose ID ends with the control ID.</summary>
    Private Function Element(ByVal id As String) As String
        Return Regex.Match(Html, "<[^>]*id=""(?:\w+_)?" & id & """[^>]*>").Value
    End Function

    Public Function Tag(ByVal id As String) As Dictionary(Of String, String)
        Return Attributes(Element(id))
    End Function

    Public Function Disabled(ByVal id As String) As Boolean
        Return Regex.IsMatch(Element(id), "disabled=|aspNetDisabled")
    End Function

    ''' <summary>The text of the selected option of the select whose name ends with the control ID.</summary>
    Public Function Selected(ByVal id As String) As String
        Return Regex.Match(Html, "<select name=""[^""]*" & id & """(?:(?!</select>).)*<option selected=""selected""[^>]*>([^<]*)<", RegexOptions.Singleline).Groups(1).Value.Replace("&#39;", "'")
    End Function

    ''' <summary>Runs SQL on the test site's database (SITE_DIR) with the sqlite3 shell and returns its output.</summary>
    Public Shared Function Sql(ByVal query As String) As String
        Dim start As New ProcessStartInfo("sqlite3", """" & Environment.GetEnvironmentVariable("SITE_DIR") & "/App_Data/polst.db"" """ & query & """")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Using shell As Process = Process.Start(start)
            Return shell.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    ''' <summary>Opens the search page as the user and begins a call; the call form's ID.</summary>
    Public Function BeginCall(Optional ByVal user As String = "admin") As String
        Open("Apps/SearchRegistrants.aspx?user=" & user)
        Post("btnBeginCall", "Begin Call")
        Return Tag("txtCallFormID")("value")
    End Function
End Class
