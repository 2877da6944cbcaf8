' Starts the site as the README says on a database made anew, with 25 rows hourly from 1 Nov 2026 and rows
' that each differ from them in one bound.
Public Class SiteFixture
    Implements IDisposable

    Public Const Url As String = "http://127.0.0.1:8080/default.aspx"
    Private ReadOnly _site As Process

    Public Sub New()
        ' Four levels up from the build output directory is the project root holding start.sh and
        ' src.
        Dim root = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
        Dim database = Path.Combine(root, "src/App_Data/auditing.db")
        ' The site must create the tables anew before the inserts below can run.
        File.Delete(database)
        _site = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = root})
        Using client As New HttpClient
            ' Polls once a second for up to 120 tries. After the last try the fixture goes on
            ' anyway, and the inserts then fail if the site never came up.
            For attempt = 1 To 120
                ' ContinueWith turns a refused connection into False instead of an exception from
                ' Result.
                If client.GetAsync(Url).ContinueWith(Function(t) t.IsCompletedSuccessfully AndAlso t.Result.IsSuccessStatusCode).Result Then Exit For
                Threading.Thread.Sleep(1000)
            Next
        End Using
        Using connection As New SqliteConnection("Data Source=" & database)
            connection.Open()
            ' Columns by position: ID, name, description, tree path, folder flag, image file name.
            Insert(connection, "PasswordLists", 1, "Web", "Web servers", "\", False, Nothing)
            Insert(connection, "PasswordLists", 2, "Infra", "A folder", "\", True, Nothing)
            Insert(connection, "PasswordLists", 3, "Linux", "Linux hosts", "\Infra", False, "linux.png")
            Insert(connection, "SiteLocations", 1, "Sydney")
            ' row-0 is 1 Nov 00:00 and row-24 is 2 Nov 00:00.
            For i = 0 To 24
                Insert(connection, "Auditing", Row("row-" & i, 0, New Date(2026, 11, 1).AddHours(i)))
            Next
            ' The row, the column that differs and its value.
            For Each change In {("row-end", 0, "2026-11-10 23:59:59"), ("row-late", 0, "2026-11-11"), ("row-list", 2, "3"), ("row-activity", 4, "Password Updated"),
                                 ("row-area", 6, "Hosts"), ("row-platform", 7, "Mobile"), ("row-instance", 8, "HA"), ("row-site", 9, "0")}
                ' ("row-site", 9, "0") gives a row like the default except SiteID 0. The 25 hourly
                ' rows and these 8 make 33 current rows. Leaving out row-area gives the 32 in the
                ' area searched, and also leaving out row-list gives the 31 on list 1.
                Insert(connection, "Auditing", Row(change.Item1, change.Item2, change.Item3))
            Next
            Insert(connection, "AuditingArchive", Row("row-archived", 0, "2026-11-03"))
        End Using
    End Sub

    Private Shared Function Row(description As String, column As Integer, value As Object) As Object()
        ' Positions: AuditDate, UserID, PasswordListID, PasswordID, ActivityType, Description,
        ' AuditArea, Platform, Instance, SiteID. They must match the table's column order, since
        ' inserts give no column names.
        Dim values As Object() = {"2026-11-05 12:00:00", "jsmith", 1, 7, "Password Viewed", description, "Password Lists", "Web", "Primary", 1}
        values(column) = value
        Return values
    End Function

    Private Shared Sub Insert(connection As SqliteConnection, table As String, ParamArray values As Object())
        Dim command = connection.CreateCommand()
        command.CommandText = "INSERT INTO " & table & " VALUES (" & String.Join(", ", values.Select(Function(v, i) "@p" & i)) & ")"
        For i = 0 To values.Length - 1
            ' Nothing becomes SQL NULL here, unlike Execute in the site, which sends "".
            command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        command.ExecuteNonQuery()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) also ends the child processes that start.sh launched, not just bash.
        _site.Kill(True)
    End Sub
End Class

' Keeps the session cookie; posts the page's hidden fields and the fields given.
Public Class Browser
    ''' <summary>
    ''' The cookie container carries the ASP.NET session cookie from one request to the next within
    ''' this Browser only.
    ''' </summary>
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Property Response As HttpResponseMessage
    Public Property Html As String

    Public Sub New()
        Load(_client.GetAsync(SiteFixture.Url).Result)
    End Sub

    ' The grid rows' descriptions.
    Public Function Rows() As String()
        ' Matches only cells whose whole text is a seeded description starting with "row-".
        Return Regex.Matches(Html, "<td>(row-[\w-]+)</td>").Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    Public Function Options(name As String) As String()
        ' Takes the text of each option from the named select up to its first closing tag. An
        ' unknown name gives an empty array.
        Return Regex.Matches(Regex.Match(Html, "name=""" & Regex.Escape(name) & """[\s\S]*?</select>").Value, ">([^<]+)</option>").Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    ' Posts back as __doPostBack(eventTarget) does; a submit button clicked goes among the fields.
    Public Sub Post(eventTarget As String, ParamArray namesAndValues As String())
        ' Only hidden inputs written with name, id and value in that order are carried back, with
        ' values HTML-decoded so view state posts intact. A repeated name makes ToDictionary
        ' throw.
        Dim form = Regex.Matches(Html, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        ' An empty target posts as a plain form submit, where a button named among the fields
        ' decides the event.
        form("__EVENTTARGET") = eventTarget
        For i = 0 To namesAndValues.Length - 1 Step 2
            form(namesAndValues(i)) = namesAndValues(i + 1)
        Next
        Load(_client.PostAsync(SiteFixture.Url, New FormUrlEncodedContent(form)).Result)
    End Sub

    Public Sub Click(text As String)
        ' Finds the link whose text follows a __doPostBack call with an empty argument. The quotes
        ' are HTML-encoded in the page. No match posts with an empty target.
        Post(Regex.Match(Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & text & "<").Groups(1).Value)
    End Sub

    Private Sub Load(answer As HttpResponseMessage)
        Response = answer
        ' Blocks until the whole body is read, so Html always matches Response.
        Html = answer.Content.ReadAsStringAsync().Result
    End Sub
End Class
