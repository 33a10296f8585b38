Imports HelpersAutoprov.Enums

' Serves the pages as the host does, in an ASP.NET application domain of its own.
Public Class PageHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Runs one request through ASP.NET in this object's domain and returns all the page wrote;
    ''' query comes without its leading '?'. The tests call it from another domain, which
    ''' MarshalByRefObject allows.
    ''' </summary>
    Public Function Fetch(page As String, query As String) As String
        Dim writer As New StringWriter
        HttpRuntime.ProcessRequest(New Hosting.SimpleWorkerRequest(page, query, writer))
        Return writer.ToString()
    End Function
End Class

' Each page through the start (web.config, Global.asax, the handler), on a copy of the
' web root whose database is made from src/App_Data/schema.sql.
Public Class PagesTests

    ''' <summary>
    ''' S2's past validUntil, S3's date two days ahead and S4's lack of params each lead to one
    ''' message type. The rows with a NULL scheme form the base set; S1 overrides its language and
    ''' adds a brand param and group G1's domain, which only account A1 of group G1 receives.
    ''' </summary>
    Private Const Seed As String = "
        INSERT INTO Schemes (GUID, ID, forceUsername, validUntil) VALUES ('S1', 'main', 0, NULL), ('S2', 'old', 0, '2020-01-01'),
            ('S3', 'soon', 0, date('now', '+2 days')), ('S4', 'empty', 0, NULL), ('S5', 'forced', 1, NULL);
        INSERT INTO Params (SchemeGUID, GroupGUID, Name, Value) VALUES (NULL, '', '\System\Language', 'en'), (NULL, '', '\Media\Codecs', 'G711'),
            ('S1', '', '\System\Language', 'de'), ('S1', '', '\Brand\PreCheckURLs', 'x'), ('S1', '', '\Accounts\Account_1\Username', ''),
            ('S1', 'G1', '\Accounts\Account_0\Domain', 'group.example'), ('S3', '', '\System\Language', 'it'), ('S5', '', '\System\Language', 'es');
        INSERT INTO SkipList (SchemeGUID, Name, Value) VALUES ('S1', '\System\Language', 1);
        INSERT INTO Accounts (GUID, SchemeGUID, GroupGUID, displayName, username, password, intUsername, intPassword, winUser, comName)
            VALUES ('A1', 'S1', 'G1', 'Bob', 'bob', 'bobpw', 'ibob', 'ipw', 'bobw', 'PC1'), ('A2', 'S5', '', 'Carol', 'carol', '', '', '', '', '');
        INSERT INTO AccountCredentials (AccountGUID, CredentialsIndex, Username) VALUES ('A1', 1, 'bob2');
        INSERT INTO ak_credentials (ticketID, username, password, displayName) VALUES ('T1', 'sipuser', 'sippw', 'Sip');"

    ''' <summary>
    ''' A random folder per run, so no run reuses another run's database.
    ''' </summary>
    Private Shared ReadOnly WebRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Shared ReadOnly Database As String = Path.Combine(WebRoot, "App_Data", "security.db")
    Private Shared ReadOnly Host As PageHost

    ''' <summary>
    ''' The host is created last because Application_Start reads the schemes from the database, so
    ''' the copied files and the seeded database must already exist.
    ''' </summary>
    Shared Sub New()
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(WebRoot, "bin"))
        Directory.CreateDirectory(Path.Combine(WebRoot, "App_Data"))
        For Each name As String In {"web.config", "Global.asax", "bin/App.dll", "bin/Stubs.dll", "bin/Tests.dll"}
            ' The build folder is flat, so the source path takes only the file name while the
            ' target keeps the bin folder.
            File.Copy(Path.Combine(built, Path.GetFileName(name)), Path.Combine(WebRoot, name))
        Next
        Sql(File.ReadAllText(Path.Combine(built, "schema.sql")) & Seed)
        Host = Hosting.ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", WebRoot)
    End Sub

    Private Shared Function Sql(text As String) As Object
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Database)
            connection.Open()
            Dim command As Mono.Data.Sqlite.SqliteCommand = connection.CreateCommand()
            command.CommandText = text
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Gives Nothing when the list has no such entry, unlike an entry with an empty value, which
    ''' gives an empty string; the asserts rely on telling the two apart.
    ''' </summary>
    Private Shared Function Value(key As XDocument, list As String, name As String) As String
        Return key.Root.Element(list).Elements().Where(Function(x) x.@name = name).Select(Function(x) x.@value).FirstOrDefault()
    End Function

    Private Shared Function LogCount() As Integer
        Return Sql("SELECT COUNT(*) FROM Logs")
    End Function

    <Fact>
    Public Sub GetConfigAnswersTheSchemesKeyWithTheRequestsCredentialsInDemoModeAndLogsIt()
        ' The tests share one database, so log rows are counted against the count taken before the
        ' request.
        Dim logs As Integer = LogCount()
        Dim key As XDocument = XDocument.Parse(Host.Fetch("getconfig.aspx", "id=main&lic=L1&user=alice&password=pw"))

        Assert.Equal("de", Value(key, "params", "\System\Language"))
        Assert.Equal("alice", Value(key, "params", "\Accounts\Account_0\Username"))
        ' The scheme has accounts and none is matched: the password is not handed out.
        Assert.Equal("", Value(key, "params", "\Accounts\Account_0\Password"))
        ' No valid licence is loaded in this host, so every key is in demo mode.
        Assert.Equal("1", Value(key, "params", "\System\IsDemoVersion"))
        ' The brand parameter that S1 stores is left out of the key entirely, not emptied.
        Assert.Null(Value(key, "params", "\Brand\PreCheckURLs"))
        ' Group G1's domain reaches only a matched account of that group, and none matched here.
        Assert.Null(Value(key, "params", "\Accounts\Account_0\Domain"))
        Assert.StartsWith("http://127.0.0.1/poll.aspx?lic=L1&lcid=1033&sch=main&acc=&", Value(key, "params", "\AutoProvisioning\KeepAlivePollFetchURLs"))
        ' S1's skip row stores 1, the number of SkipList_LinkedToOtherParam.
        Assert.Equal(CInt(SkipListValue.SkipList_LinkedToOtherParam).ToString, Value(key, "skip_list", "\System\Language"))
        ' A base parameter with no skip row gets SkipList_UseDefault.
        Assert.Equal(CInt(SkipListValue.SkipList_UseDefault).ToString, Value(key, "skip_list", "\Media\Codecs"))
        Assert.Equal(logs + 1, LogCount())

        ' Keys fetched at the same time each hold their own request's credentials.
        Dim users(39) As String
        ' Forty parallel requests carry users u0 to u39. Each result goes to its own index so the
        ' order can be compared, and a mixed-up username would reveal state shared between
        ' requests.
        Threading.Tasks.Parallel.For(0, users.Length, Sub(i) users(i) = Value(XDocument.Parse(Host.Fetch("getconfig.aspx", "id=main&lic=L1&user=u" & i)), "params", "\Accounts\Account_0\Username"))
        Assert.Equal(Enumerable.Range(0, users.Length).Select(Function(i) "u" & i), users)
    End Sub

    ''' <summary>
    ''' The rows cover a PC match, a mismatch on ComName, the internal login, the forced scheme
    ''' matched on username alone (A2 has no extra credentials, so there is no Account_1 entry), and
    ''' a ticket, which gives SIP credentials but no account.
    ''' </summary>
    <Theory>
    <InlineData("id=main&lic=L1&winuser=bobw&ComName=PC1", "bob", "A1", "bob2")>
    <InlineData("id=main&lic=L1&winuser=bobw&ComName=PC2", "", "", "")>
    <InlineData("id=main&lic=L1&intusername=ibob&intpassword=ipw", "bob", "A1", "bob2")>
    <InlineData("id=forced&lic=L1&user=carol", "carol", "A2", Nothing)>
    <InlineData("id=main&lic=L1&akticketid=T1", "sipuser", "", "")>
    Public Sub GetConfigFindsTheAccountOrTicketCredentials(query As String, username As String, account As String, extraUsername As String)
        Dim key As XDocument = XDocument.Parse(Host.Fetch("getconfig.aspx", query))

        Assert.Equal(username, Value(key, "params", "\Accounts\Account_0\Username"))
        ' The & on both sides makes the account id match whole, and no account shows as &acc=&.
        Assert.Contains("&acc=" & account & "&", Value(key, "params", "\AutoProvisioning\KeepAlivePollFetchURLs"))
        Assert.Equal(extraUsername, Value(key, "params", "\Accounts\Account_1\Username"))
        Assert.Equal(If(account = "A1", "group.example", Nothing), Value(key, "params", "\Accounts\Account_0\Domain"))
    End Sub

    ''' <summary>
    ''' Only S3, still valid for two days, gets its own language it; every other case falls back to
    ''' the base set's en.
    ''' </summary>
    <Theory>
    <InlineData("id=main", MessageTypes.GLOBAL_ERROR_NO_LICENSE, "en")>
    <InlineData("lic=L1", MessageTypes.GLOBAL_ERROR_NO_SCHEME, "en")>
    <InlineData("id=nope&lic=L1", MessageTypes.GLOBAL_ERROR_NO_SCHEME, "en")>
    <InlineData("id=old&lic=L1", MessageTypes.ENTERPRISE_ERROR_2, "en")>
    <InlineData("id=empty&lic=L1", MessageTypes.GLOBAL_ERROR_NO_CONFIGURATION, "en")>
    <InlineData("id=soon&lic=L1", MessageTypes.ENTERPRISE_ERROR_CUSTOMER_WILL_EXPIRE, "it")>
    Public Sub GetConfigPutsTheMessageTypeIntoTheMessageUrl(query As String, messageType As MessageTypes, language As String)
        Dim key As XDocument = XDocument.Parse(Host.Fetch("getconfig.aspx", query))

        Assert.Equal(String.Format("http://127.0.0.1/message.aspx?type={0}&lcid=1033", CInt(messageType)),
                     Value(key, "params", "\AutoProvisioning\AfterAutoProvImportedMessageInfoURL"))
        Assert.Equal(language, Value(key, "params", "\System\Language"))
        Assert.Equal("1", Value(key, "params", "\System\IsDemoVersion"))
    End Sub

    <Fact>
    Public Sub GetConfigWithEchoAnswersTheKeyAsHtmlWithThePcInfo()
        Dim logs As Integer = LogCount()
        Dim page As String = Host.Fetch("getconfig.aspx", "id=main&lic=L1&winuser=w1&echo=1")

        ' VB strings do not escape backslashes, so the page must hold two backslashes before
        ' Windows user.
        Assert.StartsWith("------------- Phone Parameter -------------<br><br>----------------- PC Info -----------------<br>\\Windows user=w1<br>", page)
        Assert.Contains("<br>\System\Language=de<br>", page)
        ' An echo request writes no log row.
        Assert.Equal(logs, LogCount())
    End Sub

    <Fact>
    Public Sub GetConfigAnswersTheHtmlErrorWhenTheDatabaseCannotBeOpened()
        ' Moving the file makes the database unreadable, and Finally puts it back for the later
        ' tests in this shared host; xUnit runs one class's tests one at a time, so no other test
        ' sees it missing.
        File.Move(Database, Database & ".away")
        Try
            Assert.StartsWith("<table ", Host.Fetch("getconfig.aspx", "id=main&lic=L1"))
        Finally
            File.Move(Database & ".away", Database)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptionAnswersTheFixedStringEncryptedWithTheCodesKey()
        ' The page's output is checked by decrypting it with AES and zero padding, using the key's
        ' ASCII bytes as both key and IV.
        Dim aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
        aes.Padding = Security.Cryptography.PaddingMode.Zeros
        aes.Key = Text.Encoding.ASCII.GetBytes("PLACEHOLDER_KEY!")
        aes.IV = aes.Key
        Dim cipher As Byte() = Convert.FromBase64String(Host.Fetch("encryption.aspx", ""))

        Assert.Equal("0123456789012345678901234567890123456789",
                     Text.Encoding.ASCII.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length)).TrimEnd(ChrW(0)))
    End Sub

    <Fact>
    Public Sub ServicesAnswersNothing()
        ' services.aspx writes nothing at all.
        Assert.Equal("", Host.Fetch("services.aspx", ""))
    End Sub

End Class
