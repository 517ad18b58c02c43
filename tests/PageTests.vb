Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

' Drives the site that start.sh serves (SITE_URL, http://127.0.0.1:8080 by default) over HTTP, on
' rows that each test puts into the database of src/Web.config.
Public Class PageTests

    Private Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Private Const ConnectionString As String = "Host=127.0.0.1;Port=5432;Database=theatre;Username=theatre;Password=theatre"

    Private Shared Function NewClient() As HttpClient
        ' Redirects are not followed, so tests read each 302 and its Location header themselves.
        ' The cookie container keeps the session cookie between requests, which is what ties a
        ' later GET to the UserID stored at sign-in.
        Return New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(SiteUrl)}
    End Function

    Private Shared Function SignIn(client As HttpClient, returnUrl As String) As HttpResponseMessage
        Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("UserID", "nurse1")})
        ' Login stores the posted UserID in the session and answers with a redirect to ReturnUrl,
        ' returned here as the raw 302. Escaping keeps the return URL's own query, such as
        ' ?Tbslno=1, inside the one ReturnUrl parameter.
        Return client.PostAsync("/Login.aspx?ReturnUrl=" & Uri.EscapeDataString(returnUrl), form).Result
    End Function

    Private Shared Function SignedInPage(url As String) As String
        ' A fresh client per call gives each page request its own session.
        Dim client = NewClient()
        ' The sign-in response is discarded; only the session cookie it leaves in the client
        ' matters for the GET that follows.
        SignIn(client, url)
        Dim response = client.GetAsync(url).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ' Runs SQL whose values are bound as @p0, @p1, ...
    Private Shared Sub Exec(sql As String, ParamArray values() As Object)
        Using conn As New NpgsqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                For n = 0 To values.Length - 1
                    ' Parameter names p0, p1... follow the order of values. Nothing becomes
                    ' DBNull, so a caller can write SQL NULL, as AddItem does for a missing
                    ' question.
                    cmd.Parameters.AddWithValue("p" & n, If(values(n), DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Sub ClearTables()
        ' Answers and group mappings are deleted before the groups and items they refer to;
        ' emptying all four tables means each test sees only the rows it adds.
        Exec("DELETE FROM THEATERBOOKINGCHECKLIST; DELETE FROM CHKLISTGROUPMAPPING; DELETE FROM CHKLISTGROUP; DELETE FROM COMMONCHECKLIST")
    End Sub

    Private Shared Sub AddGroup(code As String, desc As String)
        ' Every group is filed under module TH and checklist POSOPCHK, the same pair AddItem uses,
        ' so all rows belong to one checklist.
        Exec("INSERT INTO CHKLISTGROUP VALUES (@p0, 'TH', 'POSOPCHK', @p1)", code, desc)
    End Sub

    Private Shared Sub AddItem(slno As Integer, desc As String, yesQuest As String, noQuest As String, status As String, group As String)
        ' Values follow the table's column order: serial, module, checklist, description, yes
        ' question, no question, status.
        Exec("INSERT INTO COMMONCHECKLIST VALUES (@p0, 'TH', 'POSOPCHK', @p1, @p2, @p3, @p4)", slno, desc, yesQuest, noQuest, status)
        ' With group Nothing no mapping row is written, and the page is expected to list the item
        ' under General.
        If group IsNot Nothing Then Exec("INSERT INTO CHKLISTGROUPMAPPING VALUES (@p0, @p1)", group, slno)
    End Sub

    Private Shared Sub AddAnswer(booking As Integer, slno As Integer, answer As String, yesAns As String, noAns As String)
        Exec("INSERT INTO THEATERBOOKINGCHECKLIST VALUES (@p0, @p1, @p2, @p3, @p4)", booking, slno, answer, yesAns, noAns)
    End Sub

    ' The rows of tblMasterItems, the header row first.
    Private Shared Function TableRows(html As String) As List(Of String)
        ' The lazy match stops at the first closing table tag after tblMasterItems; Singleline
        ' lets the dot cross line breaks.
        Dim table = Regex.Match(html, "<table id=""tblMasterItems"".*?</table>", RegexOptions.Singleline)
        Assert.True(table.Success, "tblMasterItems is missing")
        ' Matches come in document order, so index 0 is the header row.
        Return Regex.Matches(table.Value, "<tr.*?</tr>", RegexOptions.Singleline).Select(Function(m) m.Value).ToList()
    End Function

    ' Puts two groups (one code holding a quote), grouped, ungrouped and inactive items, and
    ' booking 1's answers: Y with text, N with text and none.
    Private Shared Sub AddChecklist()
        ClearTables()
        ' A1 is added after B'2 but is expected first on the page, since groups are ordered by
        ' code.
        AddGroup("B'2", "Wound")
        AddGroup("A1", "Airway")
        AddItem(10, "Breathing", "Rate?", "Why not?", "Y", "A1")
        AddItem(11, "Dressing", Nothing, "Why?", "Y", "B'2")
        AddItem(12, "Suction", "Where?", Nothing, "Y", "A1")
        AddItem(13, "Retired", "x", "y", "N", "A1")
        AddItem(14, "Pain", "Score?", "Plan?", "Y", Nothing)
        AddItem(15, "Nausea", Nothing, Nothing, "Y", Nothing)
        AddItem(16, "Old form", "x", "y", "N", Nothing)
        ' Booking 1 has answers only for items 10 and 11; items 12, 14 and 15 stay unanswered.
        AddAnswer(1, 10, "Y", "steady", Nothing)
        AddAnswer(1, 11, "N", Nothing, "soaked")
    End Sub

    <Fact>
    Public Sub DrawsTheChecklistOfABooking()
        AddChecklist()
        Dim rows = TableRows(SignedInPage("/PostOperativeChecklist.aspx?Tbslno=1"))

        ' Header, Airway heading, items 10 and 12, Wound heading, item 11, General heading, items
        ' 14 and 15: 9 rows, with 13 and 16 left out as inactive.
        Assert.Equal(9, rows.Count)
        Assert.Contains("<b>S#</b>", rows(0))
        Assert.Contains("<b>Airway</b>", rows(1))
        Assert.Contains("<b>Wound</b>", rows(4))
        Assert.Contains("<b>General</b>", rows(6))
        ' Each tuple holds the row index, the number shown in the first cell, the id suffix of the
        ' row's controls and the CCN_SLNO in the hidden field.
        Dim items = {(2, "1", "_0_0", "10"), (3, "2", "_0_1", "12"), (5, "1", "_1_0", "11"), (7, "1", "_2_0", "14"), (8, "2", "_3_1", "15")}
        For Each item In items
            Assert.Contains("<td style=""width:4%;"">" & item.Item2 & "</td>", rows(item.Item1))
            Assert.Contains("id=""hidQuestSlno" & item.Item3 & """ type=""hidden"" value=""" & item.Item4 & """", rows(item.Item1))
        Next
        Assert.DoesNotContain("Retired", String.Join("", rows))
        Assert.DoesNotContain("Old form", String.Join("", rows))

        ' Y with text: Yes checked and its follow-up shown with the saved text; No hidden.
        Assert.Contains("id=""chkYesQuest_0_0"" type=""checkbox"" checked=""checked""", rows(2))
        Assert.Contains("<div class=""DivYesQuest""><span class=""lblYesQuest"">Rate?</span><br/><textarea name=""txtYesAnswer_0_0"" id=""txtYesAnswer_0_0"">steady</textarea>", rows(2))
        ' The No follow-up's textarea name is TBC_NOANS plus the suffix without its leading
        ' underscore, unlike txtYesAnswer_0_0.
        Assert.Contains("<div class=""DivNoQuest"" style=""display:none;""><br/><span class=""lblNoQuest"">Why not?</span><textarea name=""TBC_NOANS0_0""", rows(2))
        ' N with text: No checked and shown with the saved text in TBC_NOANS1_0; Yes hidden and empty.
        Assert.Contains("id=""chkNoQuest_1_0"" type=""checkbox"" checked=""checked""", rows(5))
        Assert.Contains("<div class=""DivYesQuest"" style=""display:none;""></div>", rows(5))
        Assert.Contains("<div class=""DivNoQuest""><br/><span class=""lblNoQuest"">Why?</span><textarea name=""TBC_NOANS1_0"" id=""TBC_NOANS1_0"">soaked</textarea>", rows(5))
        ' No answer: nothing checked, both follow-ups hidden; General rows keep the same form.
        For Each r In {3, 7, 8}
            Assert.DoesNotContain("checked", rows(r))
            ' An unanswered row keeps both follow-up divs hidden, hence exactly two display:none
            ' styles.
            Assert.Equal(2, Regex.Matches(rows(r), "style=""display:none;""").Count)
        Next
        Assert.Contains("<textarea name=""TBC_NOANS2_0"" id=""TBC_NOANS2_0""></textarea>", rows(7))
        ' Item 15 has neither question, so its row has no textarea at all.
        Assert.DoesNotContain("textarea", rows(8))
    End Sub

    <Fact>
    Public Sub GeneralWithoutGroupsAndNothingCheckedWithoutAnswers()
        ClearTables()
        AddItem(14, "Pain", "Score?", "Plan?", "Y", Nothing)
        Dim general = TableRows(SignedInPage("/PostOperativeChecklist.aspx?Tbslno=1"))
        ' Header, General heading and the single item make 3 rows.
        Assert.Equal(3, general.Count)
        Assert.Contains("<b>General</b>", general(1))
        Assert.Contains("id=""hidQuestSlno_0_0"" type=""hidden"" value=""14""", general(2))

        AddChecklist()
        ' Booking 2 has no saved answers, so the same checklist must come out unchecked.
        Dim rows = TableRows(SignedInPage("/PostOperativeChecklist.aspx?Tbslno=2"))
        Assert.Equal(9, rows.Count)
        Dim html = String.Join("", rows)
        Assert.DoesNotContain("checked", html)
        ' Five item rows, each with its Yes and No follow-up hidden, give 10.
        Assert.Equal(10, Regex.Matches(html, "style=""display:none;""").Count)
        Assert.DoesNotContain("steady", html)
        Assert.DoesNotContain("soaked", html)
    End Sub

    <Fact>
    Public Sub SendsToSignInAndBack()
        Const url As String = "/PostOperativeChecklist.aspx?Tbslno=1"
        Dim client = NewClient()
        Dim response = client.GetAsync(url).Result
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' Compared ignoring case because HttpUtility.UrlEncode writes lowercase hex escapes (%2f)
        ' where Uri.EscapeDataString writes uppercase (%2F).
        Assert.Equal("/Login.aspx?ReturnUrl=" & Uri.EscapeDataString(url), response.Headers.Location.OriginalString, ignoreCase:=True)

        response = SignIn(client, url)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' Login redirects to ReturnUrl exactly as it was decoded from the query.
        Assert.Equal(url, response.Headers.Location.OriginalString)
        response = client.GetAsync(url).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("id=""tblMasterItems""", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub LogsAndShowsErrorWhenTheBookingIsRejected()
        AddChecklist()
        ' Climbs four directories from the test binaries, then into src/App_Data, where
        ' AddToLogFile writes through MapPath.
        Dim logFile = Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/ErrorLog.txt")
        ' Only text appended after this length is checked, so older entries are ignored; a missing
        ' file counts as length 0.
        Dim before = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)

        ' GetCheckList casts the booking to INTEGER, which PostgreSQL rejects for abc, yet the
        ' page must still answer 200.
        Dim html = SignedInPage("/PostOperativeChecklist.aspx?Tbslno=abc")
        Assert.Contains("ShowError('Error','Error  ');", html)
        Assert.DoesNotContain("tblMasterItems", html)
        ' The new entry must name the failing method and the requested path with its query.
        Dim entry = File.ReadAllText(logFile).Substring(before)
        Assert.Contains("Method : DrawTable", entry)
        Assert.Contains("Exception Path : /PostOperativeChecklist.aspx?Tbslno=abc", entry)
    End Sub

End Class
