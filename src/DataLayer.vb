Namespace Passwordstate

    Public Module Common
        ' Runs the SQL with the values as @p0, @p1, ... (Nothing as "") and returns its rows.
        Friend Function Execute(sql As String, ParamArray values As Object()) As DataTable
            ' Each call opens a new connection from the "Auditing" connection string, and the
            ' Using block disposes it with the command. Nothing is kept between calls.
            Using connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Auditing").ConnectionString), command As New SqliteCommand(sql, connection)
                For i = 0 To values.Length - 1
                    ' Parameters are numbered by position, so the nth value becomes @p(n-1). A
                    ' Nothing becomes "", which is what the "@pN = ''" tests in the queries below
                    ' treat as no filter.
                    command.Parameters.AddWithValue("@p" & i, If(values(i), ""))
                Next
                Dim table As New DataTable
                ' The adapter opens the closed connection for the fill and closes it again, so no
                ' explicit Open is needed.
                Call New SqliteDataAdapter(command).Fill(table)
                Return table
            End Using
        End Function

        ' Sets up a new session from web.config's appSettings.
        Public Sub QuerySessionStatus(pagePath As String)
            Dim session = HttpContext.Current.Session
            ' CultureInfo marks a session as already set up. Only the first request of a session
            ' copies the four appSettings values, and later requests keep whatever the session
            ' then holds.
            If session("CultureInfo") IsNot Nothing Then Return
            For Each key In {"CultureInfo", "UserCultureInfo", "ScreenResolution", "PassiveNode"}
                session(key) = ConfigurationManager.AppSettings(key)
            Next
        End Sub

        Public Function ReturnCSSStyling() As String
            Return "<style>body{font-family:sans-serif}</style>"
        End Function

        Public Function GetCurrentDateTime() As Date
            Return Date.Now
        End Function
    End Module

    ' The page size saved for a grid at a screen resolution: "0" for no paging.
    Public Module GridSetting
        Public Sub LoadGridSettings(gridName As String, screenResolution As String, grid As RadGrid)
            ' With no saved row the grid keeps the paging it already has.
            Dim rows = Execute("SELECT PageSize FROM GridSettings WHERE GridName = @p0 AND ScreenResolution = @p1", gridName, screenResolution).Rows
            If rows.Count = 0 Then Return
            ' A saved "0" turns paging off and leaves PageSize as it was. A saved "25" turns
            ' paging on and sets PageSize to 25.
            grid.AllowPaging = rows(0)("PageSize") <> "0"
            If grid.AllowPaging Then grid.PageSize = rows(0)("PageSize")
        End Sub

        Public Sub SaveGridSettings(gridName As String, screenResolution As String, grid As RadGrid, pageSize As String)
            ' INSERT OR REPLACE only replaces an older row when the table has a unique key
            ' covering these columns. Without one, each save adds a row, and LoadGridSettings
            ' reads whichever comes first.
            Execute("INSERT OR REPLACE INTO GridSettings (GridName, ScreenResolution, PageSize) VALUES (@p0, @p1, @p2)", gridName, screenResolution, pageSize)
        End Sub
    End Module

    Public Module PasswordList
        Public Function GetBasicPasswordListInformation() As DataTable
            Return Execute("SELECT PasswordListID, PasswordList, Description, TreePath, Folder, ImageFileName FROM PasswordLists")
        End Function
    End Module

    Public Module SiteLocation
        ' The sites with those IDs; {""} means every site.
        Public Function QuerySiteLocations(siteIDs As String()) As DataTable
            ' Only a one-element array holding "" means every site. Any other array is taken as a
            ' list of IDs.
            If siteIDs.SequenceEqual({""}) Then Return Execute("SELECT SiteID, SiteLocation FROM SiteLocations ORDER BY SiteLocation")
            ' The IDs array is passed straight through as the ParamArray. So {"1","3"} gives "IN
            ' (@p0, @p1)" bound to "1" and "3".
            Return Execute("SELECT SiteID, SiteLocation FROM SiteLocations WHERE SiteID IN (" & String.Join(", ", siteIDs.Select(Function(id, i) "@p" & i)) & ") ORDER BY SiteLocation", siteIDs)
        End Function
    End Module

    Public Module Audit
        ' Newest first, from the archive when archived is "True"; each other argument but "" or Nothing narrows
        ' the rows. The dates (yyyyMMdd) take in whole days; site "0" is the internal site.
        Public Function QueryAuditing(passwordListID As String, passwordID As String, activityType As String, beginDate As String, endDate As String, auditArea As String, platform As String, instance As String, maxRecords As String, siteID As String, archived As String) As DataTable
            ' A yyyyMMdd day becomes the text date at the start of that day plus offset.
            ' "20261110" with offset 1 gives "2026-11-11", so "AuditDate < '2026-11-11'" still
            ' keeps 2026-11-10 23:59:59. "" stays "" (no bound), and any other format throws
            ' FormatException.
            Dim dayStart = Function(day As String, offset As Integer) If(day = "", "", Date.ParseExact(day, "yyyyMMdd", CultureInfo.InvariantCulture).AddDays(offset).ToString("yyyy-MM-dd"))
            ' Only the table name is built into the text, and it is one of two fixed names.
            ' Everything else is a parameter, bound by position, so siteID as the ninth value is
            ' @p8. The LEFT JOINs keep rows whose site has no match, such as site 0, and show them
            ' as 'Internal'. maxRecords goes through CInt, so "abc" throws and callers must check
            ' it first.
            Return Execute("SELECT a.AuditDate, a.UserID, l.PasswordList, a.ActivityType, a.Description, a.Platform, a.Instance, IFNULL(s.SiteLocation, 'Internal') AS SiteLocation, a.PasswordID, a.PasswordListID FROM " &
                If(archived = "True", "AuditingArchive", "Auditing") & " a LEFT JOIN PasswordLists l ON l.PasswordListID = a.PasswordListID LEFT JOIN SiteLocations s ON s.SiteID = a.SiteID " &
                "WHERE (@p0 = '' OR a.PasswordListID = @p0) AND (@p1 = '' OR a.PasswordID = @p1) AND (@p2 = '' OR a.ActivityType = @p2) " &
                "AND (@p3 = '' OR a.AuditDate >= @p3) AND (@p4 = '' OR a.AuditDate < @p4) AND (@p5 = '' OR a.AuditArea = @p5) " &
                "AND (@p6 = '' OR a.Platform = @p6) AND (@p7 = '' OR a.Instance = @p7) AND (@p8 = '' OR a.SiteID = @p8) ORDER BY a.AuditDate DESC LIMIT @p9",
                passwordListID, passwordID, activityType, dayStart(beginDate, 0), dayStart(endDate, 1), auditArea, platform, instance, siteID, CInt(maxRecords))
        End Function
    End Module

End Namespace
