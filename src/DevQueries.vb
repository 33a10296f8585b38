Imports HelpersObnorelPublic.SQL2

Public Class DevQueries

    ' The scheme's account whose PC fields that are set all equal the request's.
    Public Shared Function getAccount(ByRef matchedByPc As Boolean, schemeGUID As String, winUser As String, workgroup As String,
                                      domain As String, comName As String, pcIP As String) As DataRow
        ' The concatenation test keeps only accounts with at least one PC field set; without it,
        ' an account with all five empty would match every request. Each IN ('', @pN) lets an
        ' empty stored field match any request value, and a NULL in any of the five columns makes
        ' the concatenation NULL and drops the row. Example: stored winUser bobw and comName PC1
        ' match a request of bobw and PC1 but not bobw and PC2. With no ORDER BY, the database
        ' decides which of several matches comes first.
        Dim row As DataRow = FirstRow(GetDataTable(
            "SELECT * FROM Accounts WHERE SchemeGUID = @p0 AND winUser || workgroup || domain || comName || pcIP <> ''" &
            " AND winUser IN ('', @p1) AND workgroup IN ('', @p2) AND domain IN ('', @p3) AND comName IN ('', @p4) AND pcIP IN ('', @p5)",
            schemeGUID, winUser, workgroup, domain, comName, pcIP))
        ' Always written, so callers need not reset it: False whenever no account matched.
        matchedByPc = row IsNot Nothing
        Return row
    End Function

    Public Shared Function getAccount(schemeGUID As String, intUsername As String, intPassword As String) As DataRow
        ' An exact match on the internal login pair only; PC fields and force flags play no part
        ' here.
        Return FirstRow(GetDataTable("SELECT * FROM Accounts WHERE SchemeGUID = @p0 AND intUsername = @p1 AND intPassword = @p2",
                                     schemeGUID, intUsername, intPassword))
    End Function

    ' The scheme's account whose fields that are forced (flag not 0) equal the given values.
    Public Shared Function getAccount(schemeGUID As String, forceDisplayName As Integer, forceUsername As Integer, forceAuthUsername As Integer,
                                      forcePassword As Integer, displayName As String, username As String, authUsername As String,
                                      password As String) As DataRow
        ' A flag of 0 makes its clause true, so that field is not compared, and with all four
        ' flags 0 any account of the scheme matches. Example: forceUsername 1 with the rest 0
        ' compares only username with @p6.
        Return FirstRow(GetDataTable(
            "SELECT * FROM Accounts WHERE SchemeGUID = @p0 AND (@p1 = 0 OR displayName = @p5) AND (@p2 = 0 OR username = @p6)" &
            " AND (@p3 = 0 OR authUsername = @p7) AND (@p4 = 0 OR password = @p8)",
            schemeGUID, forceDisplayName, forceUsername, forceAuthUsername, forcePassword, displayName, username, authUsername, password))
    End Function

    Public Shared Function GetSipCredentialsFrom_ak_credentials(ticketID As String, ByRef username As String, ByRef password As String,
                                                                ByRef displayName As String) As Boolean
        Dim row As DataRow = FirstRow(GetDataTable("SELECT * FROM ak_credentials WHERE ticketID = @p0", ticketID))
        ' An unknown ticket leaves the three ByRef arguments as the caller passed them.
        If row Is Nothing Then Return False
        username = row("username")
        password = row("password")
        displayName = row("displayName")
        Return True
    End Function

    Public Shared Function getSchemeAccountsCounter(schemeGUID As String) As Integer
        ' COUNT(*) always yields one row, so Rows(0) exists and an unknown scheme gives 0.
        Return GetDataTable("SELECT COUNT(*) FROM Accounts WHERE SchemeGUID = @p0", schemeGUID).Rows(0)(0)
    End Function

    Public Shared Sub addLog(schemeGUID As String, accountGUID As String, lic As String, lcid As String,
                             winUser As String, workgroup As String, domain As String, comName As String,
                             displayName As String, username As String, authUsername As String, password As String,
                             intUsername As String, intPassword As String, errorType As Integer, response As String)
        Execute("INSERT INTO Logs (schemeGUID, accountGUID, lic, lcid, winUser, workgroup, domain, comName, displayName, username," &
                " authUsername, password, intUsername, intPassword, errorType, response)" &
                " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)",
                schemeGUID, accountGUID, lic, lcid, winUser, workgroup, domain, comName, displayName, username,
                authUsername, password, intUsername, intPassword, errorType, response)
    End Sub

    Public Shared Sub addPollRequest(lic As String, lcid As Integer, schemeGUID As String, activationID As String, isDemo As Boolean)
        Execute("INSERT INTO Polls (lic, lcid, schemeGUID, activationID, isDemo) VALUES (@p0, @p1, @p2, @p3, @p4)",
                lic, lcid, schemeGUID, activationID, isDemo)
    End Sub

    Public Shared Sub removeOldPolls(schemeGUID As String, maxSeconds As Integer)
        ' strftime('%s', 'now') is the current Unix time in seconds, so time must hold seconds
        ' too. Example: now 1000 and maxSeconds 300 deletes polls with time below 700; a poll at
        ' exactly 700 stays, and GetActivePolls still counts it.
        Execute("DELETE FROM Polls WHERE schemeGUID = @p0 AND time < strftime('%s', 'now') - @p1", schemeGUID, maxSeconds)
    End Sub

    ' The distinct licence ids, other than exceptLic, polled within maxSeconds over the schemes of the table.
    Public Shared Function GetActivePolls(maxSeconds As Integer, schemes As DataTable, exceptLic As String) As Integer
        ' maxSeconds and exceptLic take @p0 and @p1, and the scheme GUIDs follow from @p2.
        Dim values As New List(Of Object) From {maxSeconds, exceptLic}
        Dim names As New List(Of String)
        For Each row As DataRow In schemes.Rows
            ' The name is built from the count before its value is added, so two schemes give @p2
            ' and @p3, matching positions 2 and 3 of values.
            names.Add("@p" & values.Count)
            values.Add(row("GUID"))
        Next
        ' Counts distinct licences, not polls: one licence polling ten times in the window counts
        ' once.
        Return GetDataTable("SELECT COUNT(DISTINCT lic) FROM Polls WHERE time >= strftime('%s', 'now') - @p0 AND lic <> @p1" &
                            " AND schemeGUID IN (" & String.Join(", ", names) & ")", values.ToArray()).Rows(0)(0)
    End Function

    Public Shared Function GetActivePolls(maxSeconds As Integer, schemeGUID As String, exceptLic As String) As Integer
        Return GetDataTable("SELECT COUNT(DISTINCT lic) FROM Polls WHERE time >= strftime('%s', 'now') - @p0 AND lic <> @p1 AND schemeGUID = @p2",
                            maxSeconds, exceptLic, schemeGUID).Rows(0)(0)
    End Function

    Friend Shared Function FirstRow(table As DataTable) As DataRow
        ' Gives Nothing for an empty table; the table itself must not be Nothing.
        Return If(table.Rows.Count = 0, Nothing, table.Rows(0))
    End Function

End Class
