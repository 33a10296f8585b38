Imports System.Web
Imports Dev.Encryption
Imports HelpersAutoprov
Imports HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic.XML.XmlBuilder
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2.libParams
Imports HelpersAutoprov.Enums
Imports HelpersObnorelPublic
Imports HelpersAutoprov.ACS
Imports HelpersObnorelPublic.XML
Imports HelpersObnorelPublic.StringTools
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovConsts


''' <summary>
''' Answers web requests for a provisioning configuration and returns it as an XML download, or as
''' an HTML dump when echo is requested. GetConfig.DoTask runs a fixed chain of checks: it loads the
''' global license from application state, tests the database, parses the query string, requires
''' license and scheme IDs, and loads the scheme. generateKey then chooses account credentials, and
''' Outputs.ResponseKey builds the parameter and skip lists, merges them and writes the response.
''' The checks share state through the pLicense, pRequest and pScheme fields, and any check that
''' fails writes its own response so DoTask simply stops. The Encryption branch returns the Base64
''' AES encryption of a fixed string.
''' </summary>
Public Class Dev
    ' ---------------------------------------------------------------------------------------------

    Public Class Services
        '#### Background Services
        Public Shared Sub DoTask()
            Dim request As HttpRequest

            request = HttpContext.Current.Request
        End Sub
    End Class

    ''' <summary>
    ''' Holds the configuration request flow. The nested Check and Outputs classes read and write
    ''' this class's shared fields instead of receiving them as arguments, so they only work after
    ''' DoTask has filled those fields in order.
    ''' </summary>
    Public Class GetConfig

        ''' <summary>
        ''' Chooses the text that Outputs.ResponseErrorHTML places in its centred table cell.
        ''' </summary>
        Public Enum errorMessage
            invalidLicence
            dbNotAccessible
        End Enum

        ''' <summary>
        ''' A shared field, not thread-static, so every request thread sees the object most recently
        ''' read by CheckGlobalLicense, which reloads it from application state on every request.
        ''' </summary>
        Private Shared pLicense As HelpersAutoprov.XLicense.Lic
        ''' <summary>
        ''' Read by CheckLicenseWillExpire and by the expiry date in the message URL. While it holds
        ''' the default Date it compares equal to Nothing, and the expiry check is skipped.
        ''' </summary>
        Private Shared pLicenseValidUntil As Date
        ''' <summary>
        ''' Thread-static, so each worker thread keeps its own parsed query string and concurrent
        ''' requests on different threads do not overwrite each other's values. DoTask must assign
        ''' it before any Check or Outputs member reads it.
        ''' </summary>
        <ThreadStatic> Private Shared pRequest As RequestUrlParams
        ''' <summary>
        ''' Thread-static like pRequest. DoTask fills it from the database, and
        ''' Outputs.ResponseKey(messageType, errorType) replaces it with an empty Scheme before
        ''' building an error configuration.
        ''' </summary>
        <ThreadStatic> Private Shared pScheme As AutoprovLibs.v2.Structures.DB.Scheme
        Private Shared pAprTemplatePath As String

        ''' <summary>
        ''' Because this is False, DoTask builds RequestUrlParams with decryption off, and the query
        ''' values are used as they arrive.
        ''' </summary>
        Private Const pUseCryptedParams As Boolean = False
        Private Const pDownloadFileName As String = "key.apr"
        ''' <summary>
        ''' Its value of 1 makes RequestACSParams pass writeLogFile = True to the ACS request.
        ''' </summary>
        Private Const g_WC_ACS_REQUESTS_LOG_BOOTSTRAP As Integer = 1
        ''' <summary>
        ''' Path.Combine with an empty second part returns the first part unchanged, so the ACS log
        ''' path passed on is the application's physical root.
        ''' </summary>
        Private Const g_WC_ACS_REQUESTS_LOG_FOLDER As String = ""

        ''' <summary>
        ''' The order matters. The license has to be loaded before RequestUrlParams because its
        ''' saltKey is passed in, the ID has to be checked before the scheme query uses it, and the
        ''' scheme has to exist before its flags are adjusted. Each Check writes its own response
        ''' when it returns False, so every failure leaves here after exactly one response.
        ''' </summary>
        Public Shared Sub DoTask()
            If Not Check.CheckGlobalLicense() Then Exit Sub
            If Not Check.CheckDbAccessibility() Then Exit Sub

            ' Parses and stores this thread's query values. The salt key only matters when
            ' decryption is on.
            pRequest = New RequestUrlParams(pUseCryptedParams, pLicense.saltKey)
            If Not Check.CheckLIC() Then Exit Sub
            If Not Check.CheckID() Then Exit Sub

            ' Builds the scheme from the query result for the requested ID. CheckScheme then
            ' treats an empty GUID as no matching scheme.
            pScheme = New AutoprovLibs.v2.Structures.DB.Scheme(Queries2.XWCG.getScheme(pRequest.ID))
            If Not Check.CheckScheme() Then Exit Sub

            ' Scheme-level poll disabling only counts when the license allows it. For example,
            ' allowDisablePolling = False with disablePoll = True gives False, so polling stays
            ' on.
            pScheme.disablePoll = pLicense.allowDisablePolling And pScheme.disablePoll
            ' ACS stays active only when the scheme turns it on and the license has the ACS module
            ' enabled. Later code tests only pScheme.ACSActive.
            pScheme.ACSActive = pScheme.ACSActive And HelpersAutoprov.XLicense.ModuleIsenabled(pLicense, HelpersAutoprov.XLicense.Enums.Modules.ACS)
            ' Runs only after every check has passed, so generateKey can rely on pLicense,
            ' pRequest and pScheme being set.
            generateKey()
        End Sub

        ''' <summary>
        ''' Looks for a stored account in priority order: first by PC identity, then by internal
        ''' username and password, then by whichever credential fields the scheme forces. It then
        ''' settles which credentials go into account slot 0 and hands the outcome to
        ''' Outputs.ResponseKey with no message or error set.
        ''' </summary>
        Private Shared Sub generateKey()
            Dim accountFound As Boolean
            Dim accountGUID As String
            Dim accountRow As DataRow
            Dim groupGUID As String
            Dim overwriteAuthUsername As Boolean
            ' Both of these start True, like overwriteAuthUsername and overwritePassword below.
            ' Only the branch where no lookup is possible narrows all four to the scheme's force
            ' flags.
            Dim overwriteDisplayName As Boolean = True
            Dim overwritePassword As Boolean
            Dim overwriteUsername As Boolean = True

            overwriteAuthUsername = True
            overwritePassword = True
            accountRow = Nothing
            accountFound = False
            accountGUID = ""
            groupGUID = ""
            ' Passed to the PC lookup as its first argument and read afterwards. It decides
            ' whether the found row's credentials replace the ones sent in the request.
            Dim matchedByPc As Boolean = False

            ' In Visual Basic, a string compared with "" treats Nothing as empty, so "> """ is
            ' true only for non-empty values. Any one of the five PC fields is enough to try the
            ' PC lookup.
            If pRequest.WINUSER > "" Or pRequest.WORKGROUP > "" Or pRequest.DOMAIN > "" Or pRequest.COMNAME > "" Or pRequest.PCIP > "" Then
                accountRow = DevQueries.getAccount(matchedByPc, pScheme.GUID, pRequest.WINUSER, pRequest.WORKGROUP, pRequest.DOMAIN, pRequest.COMNAME, pRequest.PCIP)
            End If

            ' The next two lookups are tried only when the PC lookup was skipped or found nothing.
            ' The internal credentials take precedence over the forced-field match.
            If accountRow Is Nothing Then
                If pRequest.INTUSERNAME > "" Or pRequest.INTPASSWORD > "" Then
                    accountRow = DevQueries.getAccount(pScheme.GUID, pRequest.INTUSERNAME, pRequest.INTPASSWORD)
                ElseIf pScheme.forceDisplayName And pRequest.DISPLAY > "" Or
                       pScheme.forceUsername And pRequest.USER > "" Or
                       pScheme.forceAuthUsername And pRequest.AUTH > "" Or
                       pScheme.forcePassword And pRequest.PASSWORD > "" Then
                    ' And binds tighter than Or, so each line of the condition above is a force
                    ' flag paired with a non-empty request field, and any one pair triggers this
                    ' lookup. CInt turns True into -1 and False into 0, so a scheme that forces
                    ' only the username passes 0, -1, 0, 0.
                    accountRow = DevQueries.getAccount(pScheme.GUID,
                                                       CInt(pScheme.forceDisplayName),
                                                       CInt(pScheme.forceUsername),
                                                       CInt(pScheme.forceAuthUsername),
                                                       CInt(pScheme.forcePassword),
                                                       pRequest.DISPLAY, pRequest.USER, pRequest.AUTH, pRequest.PASSWORD)
                Else
                    ' No identifying data was sent, so nothing is looked up, and each slot 0 field
                    ' is overwritten only when the scheme forces it. For example, forcePassword =
                    ' False means the password parameter is not marked for overwrite.
                    overwriteDisplayName = pScheme.forceDisplayName
                    overwriteUsername = pScheme.forceUsername
                    overwriteAuthUsername = pScheme.forceAuthUsername
                    overwritePassword = pScheme.forcePassword
                End If
            End If

            ' A row from any of the three lookups counts as a found account. Its GUIDs select the
            ' group parameters and the stored extra credentials in ResponseKey.
            If accountRow IsNot Nothing Then
                accountFound = True
                accountGUID = CStr(accountRow("GUID"))
                groupGUID = CStr(accountRow("GroupGUID"))
            End If

            ' Only a PC match or an internal-credential match copies the stored credentials into
            ' the request. A forced-field match leaves the request's own values, which that lookup
            ' already compared against. The row must contain all four columns shown.
            If Not accountRow Is Nothing And (matchedByPc Or (pRequest.INTUSERNAME > "" Or pRequest.INTPASSWORD > "")) Then
                pRequest.USER = CStr(accountRow("username"))
                pRequest.DISPLAY = CStr(accountRow("displayName"))
                pRequest.AUTH = CStr(accountRow("authUsername"))
                pRequest.PASSWORD = CStr(accountRow("password"))
            End If

            ' A ticket ID overrides every credential chosen above except AUTH, but only when the
            ' ticket lookup returns True. Otherwise the earlier values stay.
            If pRequest.AKTicketID > "" Then
                Dim sipDisplayName As String
                Dim sipPassword As String
                Dim sipUsername As String = ""
                sipPassword = ""
                sipDisplayName = ""
                If DevQueries.GetSipCredentialsFrom_ak_credentials(pRequest.AKTicketID, sipUsername, sipPassword, sipDisplayName) Then
                    pRequest.USER = sipUsername
                    pRequest.DISPLAY = sipDisplayName
                    pRequest.PASSWORD = sipPassword
                End If
            End If

            ' Reports the success path with the default message and error. ResponseKey can still
            ' replace both if the parameters are missing or a license limit is reached.
            Outputs.ResponseKey(overwriteDisplayName, overwriteUsername, overwriteAuthUsername, overwritePassword,
                                accountFound, groupGUID, accountGUID,
                                MessageTypes.ND_NO_MESSAGE_DEFAULT, ErrorTypes.ND_NO_ERROR_DEFAULT)
        End Sub

        ''' <summary>
        ''' A per-request snapshot of the query string. Its credential fields are changed later by
        ''' generateKey, so after that step they hold the chosen values rather than the raw input.
        ''' </summary>
        Public Class RequestUrlParams
            Public Property ID As String
            Public Property LIC As String
            Public Property PreviousLIC As String
            Public Property LCID As String
            Public Property USER As String
            Public Property AUTH As String
            Public Property DISPLAY As String
            Public Property PASSWORD As String
            Public Property INTUSERNAME As String
            Public Property INTPASSWORD As String
            Public Property WINUSER As String
            Public Property WORKGROUP As String
            Public Property DOMAIN As String
            Public Property COMNAME As String
            Public Property PCIP As String
            Public Property ACSUsername As String
            Public Property ACSPassword As String
            Public Property AKTicketID As String
            Public Property echo As Boolean

            ''' <summary>
            ''' Reads every field, optionally decrypts them all with the salt key, then normalises
            ''' LCID. A missing query key leaves the matching field as whatever Replace returns for
            ''' Nothing, and the "&gt; """ tests elsewhere treat that as empty.
            ''' </summary>
            Public Sub New(decryptParams As Boolean, decryptSaltKey As String)
                Dim request As Specialized.NameValueCollection
                request = HttpContext.Current.Request.QueryString

                ' ASP.NET decodes a literal "+" in the query string as a space, so turning spaces
                ' back into "+" restores values such as Base64 text. For example, "ab+c" sent
                ' unescaped arrives as "ab c" and is stored as "ab+c". A genuine space in any
                ' value also becomes "+".
                Me.ID = Replace(request("id"), " ", "+")
                Me.LIC = Replace(request("lic"), " ", "+")
                Me.PreviousLIC = Replace(request("prevlicid"), " ", "+")
                Me.LCID = Replace(request("lcid"), " ", "+")
                Me.USER = Replace(request("user"), " ", "+")
                Me.AUTH = Replace(request("auth"), " ", "+")
                Me.DISPLAY = Replace(request("display"), " ", "+")
                Me.PASSWORD = Replace(request("password"), " ", "+")
                Me.INTUSERNAME = Replace(request("intusername"), " ", "+")
                Me.INTPASSWORD = Replace(request("intpassword"), " ", "+")
                Me.WINUSER = Replace(request("winuser"), " ", "+")
                Me.WORKGROUP = Replace(request("workgroup"), " ", "+")
                Me.DOMAIN = Replace(request("domain"), " ", "+")
                Me.COMNAME = Replace(request("ComName"), " ", "+")
                Me.PCIP = Replace(request("PCIP"), " ", "+")
                Me.ACSUsername = Replace(request("acsusername"), " ", "+")
                Me.ACSPassword = Replace(request("acspassword"), " ", "+")
                Me.AKTicketID = Replace(request("akticketid"), " ", "+")


                ' Decryption runs after the space restoration because encrypted values can contain
                ' "+". DoTask passes the constant pUseCryptedParams, which is False.
                If decryptParams Then
                    Me.ID = HelpersNinjaTools.DecryptString(Me.ID, decryptSaltKey)
                    Me.LIC = HelpersNinjaTools.DecryptString(Me.LIC, decryptSaltKey)
                    Me.PreviousLIC = HelpersNinjaTools.DecryptString(Me.PreviousLIC, decryptSaltKey)
                    Me.LCID = HelpersNinjaTools.DecryptString(Me.LCID, decryptSaltKey)
                    Me.USER = HelpersNinjaTools.DecryptString(Me.USER, decryptSaltKey)
                    Me.AUTH = HelpersNinjaTools.DecryptString(Me.AUTH, decryptSaltKey)
                    Me.DISPLAY = HelpersNinjaTools.DecryptString(Me.DISPLAY, decryptSaltKey)
                    Me.PASSWORD = HelpersNinjaTools.DecryptString(Me.PASSWORD, decryptSaltKey)
                    Me.INTUSERNAME = HelpersNinjaTools.DecryptString(Me.INTUSERNAME, decryptSaltKey)
                    Me.INTPASSWORD = HelpersNinjaTools.DecryptString(Me.INTPASSWORD, decryptSaltKey)
                    Me.WINUSER = HelpersNinjaTools.DecryptString(Me.WINUSER, decryptSaltKey)
                    Me.WORKGROUP = HelpersNinjaTools.DecryptString(Me.WORKGROUP, decryptSaltKey)
                    Me.DOMAIN = HelpersNinjaTools.DecryptString(Me.DOMAIN, decryptSaltKey)
                    Me.COMNAME = HelpersNinjaTools.DecryptString(Me.COMNAME, decryptSaltKey)
                    Me.PCIP = HelpersNinjaTools.DecryptString(Me.PCIP, decryptSaltKey)
                    Me.ACSUsername = HelpersNinjaTools.DecryptString(Me.ACSUsername, decryptSaltKey)
                    Me.ACSPassword = HelpersNinjaTools.DecryptString(Me.ACSPassword, decryptSaltKey)
                    Me.AKTicketID = HelpersNinjaTools.DecryptString(Me.AKTicketID, decryptSaltKey)
                End If
                ' True whenever the query string has an echo entry with any value. That switches
                ' ResponseKey from the XML download to the HTML dump.
                Me.echo = Not request("echo") Is Nothing
                ' IIf evaluates both branches and returns an Object, so CStr is needed. A missing
                ' or non-numeric LCID becomes "1033", while "1031" is kept as it is. Later code
                ' calls CInt on this value.
                Me.LCID = CStr(IIf(IsNumeric(Me.LCID), Me.LCID, 1033))
                Call LICID.ParseLICID(Me.LCID, "")

            End Sub

        End Class

        ''' <summary>
        ''' Each Boolean check here writes the complete response itself before returning False, so
        ''' DoTask only has to stop. The two Sub checks instead report through ByRef message and
        ''' error values that ResponseKey reads.
        ''' </summary>
        Private Class Check
            Friend Shared Function CheckGlobalLicense() As Boolean

                ' The application entry must be present. If it is missing, pLicense is Nothing and
                ' the first member access below raises a NullReferenceException.
                pLicense = HttpContext.Current.Application("AppVarName_License")


                ' An invalid license is not rejected. Empty fields are filled with defaults so
                ' that URL building, encryption and branding have values, and ResponseKey later
                ' marks the configuration as a demo version.
                If Not pLicense.isValidLicence Then
                    If pLicense.autoprovURL = "" Then pLicense.autoprovURL = HelpersAutoprov.Common.GetAutoprovURL(HelpersAutoprov.Common.GetAutoprovUrlCaller.Default)
                    ' A seat count of -1 becomes 0, which CheckAvailableLicenses treats as
                    ' unlimited. For an invalid license it therefore never takes the "no licenses"
                    ' branch.
                    If pLicense.seats = -1 Then pLicense.seats = 0
                    If pLicense.saltKey = "" Then pLicense.saltKey = "1234567890"
                    ' Brands must have at least one element. The second brand gets defaults only
                    ' when it exists and is enabled.
                    If pLicense.Brands(0).BrandID = 0 Then pLicense.Brands(0).BrandID = 20
                    If pLicense.Brands(0).BrandName = "" Then pLicense.Brands(0).BrandName = "NinjaE"
                    If pLicense.Brands.Count > 1 Then
                        If pLicense.Brands(1).Enabled Then
                            If pLicense.Brands(1).BrandID = 0 Then pLicense.Brands(1).BrandID = 100
                            If pLicense.Brands(1).BrandName = "" Then pLicense.Brands(1).BrandName = "Juggler"

                        End If
                    End If
                End If


                ' Always succeeds. The only effect of an invalid license is the defaults above
                ' plus the demo flag set in ResponseKey.
                Return True
            End Function

            ''' <summary>
            ''' On failure, the response is the HTML table from ResponseErrorHTML rather than a key,
            ''' because no scheme or request has been parsed yet.
            ''' </summary>
            Friend Shared Function CheckDbAccessibility() As Boolean
                Dim result As Boolean

                result = DbIsAccessible()
                If Not result Then
                    Outputs.ResponseErrorHTML(errorMessage.dbNotAccessible)
                End If
                Return result
            End Function

            ''' <summary>
            ''' A missing license ID is answered with an error configuration built by the short
            ''' ResponseKey overload.
            ''' </summary>
            Friend Shared Function CheckLIC() As Boolean
                If pRequest.LIC = "" Then
                    Outputs.ResponseKey(MessageTypes.GLOBAL_ERROR_NO_LICENSE, ErrorTypes.GLOBAL_ERROR_NO_SCHEME_NO_ID)
                    Return False
                End If
                Return True
            End Function

            ''' <summary>
            ''' Runs after CheckLIC, so a request missing both IDs reports only the missing license.
            ''' </summary>
            Friend Shared Function CheckID() As Boolean
                If pRequest.ID = "" Then
                    Outputs.ResponseKey(MessageTypes.GLOBAL_ERROR_NO_SCHEME, ErrorTypes.GLOBAL_ERROR_NO_SCHEME_NO_ID)
                    Return False
                End If
                Return True
            End Function

            ''' <summary>
            ''' An empty GUID means the ID matched no scheme. For validUntil, any year of 1899 or
            ''' earlier, including the default Date, means no expiry. A date equal to today is still
            ''' valid, because only dates strictly before today fail.
            ''' </summary>
            Friend Shared Function CheckScheme() As Boolean
                If pScheme.GUID = "" Then
                    Outputs.ResponseKey(MessageTypes.GLOBAL_ERROR_NO_SCHEME, ErrorTypes.GLOBAL_ERROR_NO_SCHEME_NO_SCHEME)
                    Return False
                End If

                If pScheme.validUntil.Year > 1899 And pScheme.validUntil < Today() Then
                    Outputs.ResponseKey(MessageTypes.ENTERPRISE_ERROR_2, ErrorTypes.ENTERPRISE_ERROR_3)
                    Return False
                End If
                Return True
            End Function

            ''' <summary>
            ''' Changes messageType and erroType only when a limit is reached, so the caller's
            ''' default values pass through otherwise. Old polls are pruned first so that the counts
            ''' only cover the last maxSeconds. For example, a license timer of 300 and a scheme
            ''' timer of 600 give a window of 600.
            ''' </summary>
            Friend Shared Sub CheckAvailableLicenses(ByRef messageType As MessageTypes, ByRef erroType As ErrorTypes)
                Dim maxSeconds As Integer

                maxSeconds = Math.Max(pLicense.pollTimer, pScheme.pollTimer)
                If pLicense.activatePollTimer Then
                    Call DevQueries.removeOldPolls(pScheme.GUID, maxSeconds)
                End If

                ' A value of 0 means unlimited and -1 means none. Any other positive value is a
                ' seat count that is compared against active polls, but only while the poll timer
                ' is active and polling has not been disabled for this scheme.
                If pLicense.seats = 0 Then
                    ' unlimited licenses
                ElseIf pLicense.seats = -1 Then
                    ' no licenses
                    messageType = MessageTypes.GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
                    erroType = ErrorTypes.GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
                ElseIf pLicense.activatePollTimer AndAlso (Not pLicense.allowDisablePolling Or Not pScheme.disablePoll) Then

                    Dim pollData As DataSet
                    ' Application state must hold a DataSet with a "PollSchemes" table. Its rows
                    ' are what the global poll count is based on.
                    pollData = HttpContext.Current.Application("AppVarName_PollData")

                    Dim tbLicSchemes As DataTable
                    tbLicSchemes = pollData.Tables("PollSchemes")

                    Dim activePolls As Integer

                    activePolls = DevQueries.GetActivePolls(maxSeconds, tbLicSchemes, "")
                    ' The limit counts as reached when seats is at or below the active count. For
                    ' example, 10 seats with 10 active polls rejects the request, while 11 seats
                    ' would allow it.
                    If pLicense.seats <= activePolls Then
                        messageType = MessageTypes.GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
                        erroType = ErrorTypes.GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
                    End If

                End If
                ' The per-scheme limit is checked only if the global check set nothing, and it
                ' applies even with unlimited global seats. A maxLicences of 0 turns it off. For
                ' example, maxLicences 5 with 5 active scheme polls sets the limit message.
                If messageType = MessageTypes.ND_NO_MESSAGE_DEFAULT Then
                    If (Not pLicense.allowDisablePolling Or Not pScheme.disablePoll) AndAlso
                       (pScheme.maxLicences > 0 And pLicense.activatePollTimer) Then

                        Dim activeSchemePolls As Integer

                        activeSchemePolls = DevQueries.GetActivePolls(maxSeconds, pScheme.GUID, "")
                        If pScheme.maxLicences <= activeSchemePolls Then
                            messageType = MessageTypes.GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
                            erroType = ErrorTypes.GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
                        End If
                    End If
                End If

            End Sub

            ''' <summary>
            ''' Warns when the license ends within willExpireDays days, using a strict comparison.
            ''' With willExpireDays = 5, a date three days ahead triggers the warning, while one
            ''' exactly five days ahead does not. Dates already in the past also trigger it. Years
            ''' of 1899 or earlier are ignored.
            ''' </summary>
            Friend Shared Sub CheckLicenseWillExpire(ByRef messageType As MessageTypes, willExpireDays As Integer)
                If pLicenseValidUntil <> Nothing Then
                    If Year(pLicenseValidUntil) > 1899 And (pLicenseValidUntil < Today.AddDays(willExpireDays)) Then
                        messageType = MessageTypes.GLOBAL_ERROR_WILL_EXPIRE_DATE_REACHED_BUT_LICENSE_IS_STILL_ACTIVE
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Applies the same window to the scheme's own validUntil. On the main path CheckScheme
            ''' has already rejected past dates, so only dates from today up to four days ahead
            ''' trigger the warning when willExpireDays is 5.
            ''' </summary>
            Friend Shared Sub CheckMandatorLicenseWillExpire(ByRef messageType As MessageTypes, willExpireDays As Integer)
                Dim validUntil As Date

                validUntil = pScheme.validUntil
                If validUntil.Year > 1899 And pScheme.validUntil < Today.AddDays(willExpireDays) Then
                    messageType = MessageTypes.ENTERPRISE_ERROR_CUSTOMER_WILL_EXPIRE
                End If
            End Sub

        End Class

        Private Class Outputs

            ''' <summary>
            ''' Writes a full-size table with one centred cell. Only invalidLicence adds text.
            ''' Unlisted values get a non-breaking space so the cell is not empty.
            ''' </summary>
            Friend Shared Sub ResponseErrorHTML(err As errorMessage)
                Dim strResponse As New Text.StringBuilder
                strResponse.Append("<table cellpadding=""0"" cellspacing=""0"" style=""width:100%;height:100%;"">")
                strResponse.Append("<tr>")
                strResponse.Append("<td align=""center"">")
                Select Case err
                    Case errorMessage.invalidLicence
                        strResponse.Append("Licence is not available or not valid or expired!<br>Please start up the Northwind Ninja Autoprovisioning Editor first in order to set licence data or load a valid licence!")
                    Case errorMessage.dbNotAccessible

                    Case Else
                        strResponse.Append("&nbsp;")

                End Select
                strResponse.Append("</td>")
                strResponse.Append("</tr>")
                strResponse.Append("</table>")
                HTTP.ResponseString(strResponse.ToString)
            End Sub

            ''' <summary>
            ''' Used by the early checks before a scheme is loaded. It replaces pScheme with an
            ''' empty Scheme and passes no overwrites and no account, so the parameter lookup uses
            ''' blank scheme data and falls into the no-parameters fallback in the main overload.
            ''' </summary>
            Friend Shared Sub ResponseKey(messageType As MessageTypes, errorType As ErrorTypes)
                pScheme = New AutoprovLibs.v2.Structures.DB.Scheme
                ResponseKey(False, False, False, False, False, "", "", messageType, errorType)
            End Sub

            ''' <summary>
            ''' Builds the final configuration. It loads the scheme and group parameters, falls back
            ''' to message parameters when there are none, and runs the license checks while no
            ''' message is set. It then adds overriding parameters and skip entries, applies license
            ''' features and the demo flag, merges ACS and base parameters, removes brand parameters
            ''' and selected skip names, and finally writes either the echo page or a logged XML
            ''' download.
            ''' </summary>
            Friend Shared Sub ResponseKey(overwriteDisplayName As Boolean,
                                          overwriteUsername As Boolean,
                                          overwriteAuthUsername As Boolean,
                                          overwritePassword As Boolean,
                                          accountFound As Boolean,
                                          groupGUID As String,
                                          accountGUID As String,
                                          messageType As MessageTypes,
                                          errorType As ErrorTypes)

                Dim fetchOnlyValidUserAccounts As Boolean
                Dim conferenceEnabled As Boolean
                Dim presenceEnabled As Boolean
                Dim recordingEnabled As Boolean
                Dim companyName As String
                Dim chatEnabled As Boolean
                Dim videoEnabled As Boolean
                Dim faxEnabled As Boolean
                Dim multiSessionEnabled As Boolean

                Dim params As AutoprovLibs.v2.libParams
                ' Parameters are looked up by scheme GUID plus the account's group GUID. The group
                ' GUID is empty when no account was found.
                params = AutoprovLibs.v2.libParams.GetParams(pScheme.GUID, groupGUID)

                Dim autoLocation As String
                Dim userLocation As String
                Dim additionalParams As System.Collections.Generic.List(Of AutoprovLibs.v2.libParams.AprParamExtended)
                Dim additionalSkips As System.Collections.Generic.List(Of AutoprovLibs.v2.libParams.AprSkip)

                Dim strJugglerContacts As String


                additionalParams = New System.Collections.Generic.List(Of AutoprovLibs.v2.libParams.AprParamExtended)
                additionalSkips = New System.Collections.Generic.List(Of AutoprovLibs.v2.libParams.AprSkip)
                ' No parameters are configured. The error and message are set only if the caller
                ' left them at their defaults, and parameters are then reloaded for the message.
                ' For example, the success path ends up with
                ' GLOBAL_ERROR_NO_SCHEME_UNABLE_TO_FIND_CONTACT and GLOBAL_ERROR_NO_CONFIGURATION.
                If params.AprParams.Count = 0 Then
                    If errorType = ErrorTypes.ND_NO_ERROR_DEFAULT Then
                        errorType = ErrorTypes.GLOBAL_ERROR_NO_SCHEME_UNABLE_TO_FIND_CONTACT
                    End If
                    If messageType = MessageTypes.ND_NO_MESSAGE_DEFAULT Then
                        messageType = MessageTypes.GLOBAL_ERROR_NO_CONFIGURATION
                    End If
                    params = AutoprovLibs.v2.libParams.GetParams(messageType)

                End If

                ' These three checks form a chain: seat limits, then license expiry, then scheme
                ' expiry. Each runs only while no message is set, so only the first problem found
                ' is reported.
                If messageType = MessageTypes.ND_NO_MESSAGE_DEFAULT Then
                    Check.CheckAvailableLicenses(messageType, errorType)
                End If

                If messageType = MessageTypes.ND_NO_MESSAGE_DEFAULT Then
                    ' A five-day warning window, which CheckLicenseWillExpire compares strictly
                    ' against today plus five days.
                    Check.CheckLicenseWillExpire(messageType, 5)
                End If

                If messageType = MessageTypes.ND_NO_MESSAGE_DEFAULT Then
                    Check.CheckMandatorLicenseWillExpire(messageType, 5)
                End If

                ' If even the fallback has no parameters, the error is overwritten and all
                ' account, poll, URL and login parameters are skipped. Feature, update and demo
                ' parameters are still added below.
                If params.AprParams.Count = 0 Then
                    errorType = ErrorTypes.GLOBAL_ERROR_GENERATING_CONFIG_NO_PARAMS
                Else
                    ' Account slot 0 always takes the credentials left in pRequest by generateKey,
                    ' with the overwrite flags decided there.
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         String.Format("\Accounts\Account_{0}\DisplayName", 0), pRequest.DISPLAY, overwriteDisplayName, True))
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         String.Format("\Accounts\Account_{0}\Username", 0), pRequest.USER, overwriteUsername, True))
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         String.Format("\Accounts\Account_{0}\AuthUsername", 0), pRequest.AUTH, overwriteAuthUsername, True))
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         String.Format("\Accounts\Account_{0}\Password", 0), pRequest.PASSWORD, overwritePassword, True))

                    ' Only a found account with a GUID gets stored extra credentials. If its
                    ' configuration sets OverwriteUser for slot 0, the four slot 0 fields get
                    ' LinkedToOtherParam skip entries.
                    If accountFound And accountGUID > "" Then
                        If params.ParamValueIsTrue(
                                                    String.Format("\Accounts\Account_{0}\OverwriteUser", 0)) Then
                            additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\DisplayName", 0),
                                           SkipListValue.SkipList_LinkedToOtherParam))
                            additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\Username", 0),
                                           SkipListValue.SkipList_LinkedToOtherParam))
                            additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\AuthUsername", 0),
                                           SkipListValue.SkipList_LinkedToOtherParam))
                            additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\Password", 0),
                                           SkipListValue.SkipList_LinkedToOtherParam))
                        End If

                        ' Adds one block of four parameters for each stored credentials row, at
                        ' that row's CredentialsIndex. A row is marked to change the contact only
                        ' if at least one field is non-empty. For example, a row with all four
                        ' fields empty is still added, but with changeContact = False.
                        For Each account As AutoprovLibs.v2.Structures.DB.AccountCredentials In AutoprovLibs.v2.Queries.Accounts.GetAccountCredentials(accountGUID)
                            Dim changeContact As Boolean
                            Dim credentialsIndex As Integer

                            credentialsIndex = account.CredentialsIndex
                            changeContact = Not (account.DisplayName = "" And
                                                 account.Username = "" And
                                                 account.AuthUsername = "" And
                                                 account.Password = "")

                            additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                                    String.Format("\Accounts\Account_{0}\DisplayName", credentialsIndex), account.DisplayName, changeContact, False))
                            additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                                    String.Format("\Accounts\Account_{0}\Username", credentialsIndex), account.Username, changeContact, False))
                            additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                                    String.Format("\Accounts\Account_{0}\AuthUsername", credentialsIndex), account.AuthUsername, changeContact, False))
                            additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                                    String.Format("\Accounts\Account_{0}\Password", credentialsIndex), account.Password, changeContact, False))
                            ' The skip entries for slot 0 were already handled above, so only
                            ' higher slots are checked here. They also need changeContact, so an
                            ' empty row never gets skip entries.
                            If credentialsIndex > 0 And changeContact Then
                                If params.ParamValueIsTrue(
                                                    String.Format("\Accounts\Account_{0}\OverwriteUser", credentialsIndex)) Then
                                    additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\DisplayName", credentialsIndex),
                                                   SkipListValue.SkipList_LinkedToOtherParam))
                                    additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\Username", credentialsIndex),
                                                   SkipListValue.SkipList_LinkedToOtherParam))
                                    additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\AuthUsername", credentialsIndex),
                                                   SkipListValue.SkipList_LinkedToOtherParam))
                                    additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(String.Format("\Accounts\Account_{0}\Password", credentialsIndex),
                                                   SkipListValue.SkipList_LinkedToOtherParam))
                                End If
                            End If
                        Next


                    End If

                    '##### Juggler contact relevant
                    Dim brandInfo As String
                    Dim acsUsernameCrypted As String
                    Dim acsPasswordCrypted As String

                    ' The fragment is appended to every generated service URL. For example, with
                    ' enableFallback on and serverGUID "G" it is "&server_guid=G". In every other
                    ' case it is empty.
                    brandInfo = CStr(IIf(pLicense.enableFallback And pLicense.serverGUID > "", String.Format("&server_guid={0}", pLicense.serverGUID), ""))
                    ' The ACS credentials are encrypted with the license salt key. They are only
                    ' placed in the poll URL when ACS is active for the scheme.
                    acsUsernameCrypted = HelpersNinjaTools.EncryptString(pRequest.ACSUsername, pLicense.saltKey)
                    acsPasswordCrypted = HelpersNinjaTools.EncryptString(pRequest.ACSPassword, pLicense.saltKey)
                    Dim encryptPollRequest As Boolean
                    Dim AppendLCIDToPollURL As Boolean
                    Dim licCrypted As String
                    Dim lcidCrypted As String

                    encryptPollRequest = params.ParamValueIsTrue("\CompilerValue\EncryptPollRequest")
                    AppendLCIDToPollURL = params.ParamValueIsTrue("\CompilerValue\AppendLCIDToPollURL")
                    ' With EncryptPollRequest or AppendLCIDToPollURL set, a literal %%license_id%%
                    ' or %%lcid%% token is written into the URL instead of the request's value.
                    licCrypted = CStr(IIf(encryptPollRequest, "%%license_id%%", pRequest.LIC))
                    lcidCrypted = CStr(IIf(AppendLCIDToPollURL, "%%lcid%%", pRequest.LCID))

                    Dim pollScheme As New System.Text.StringBuilder()
                    ' For example, LIC "L1", LCID "1033", scheme ID "S" and account "A" with no
                    ' flags give "lic=L1&lcid=1033&sch=S&acc=A&aid=---ActivationID---". With
                    ' encryption on, the query starts with "sc=1&lic=%%license_id%%". The account
                    ' value is empty when no account was found.
                    pollScheme.AppendFormat("lic={0}&lcid={1}&sch={2}&acc={3}&aid=---ActivationID---",
                                            licCrypted, lcidCrypted, pRequest.ID, accountGUID)
                    If encryptPollRequest Then pollScheme.Insert(0, "sc=1&")

                    If pLicense.AppendIsDemoToPollFetchURL Then
                        pollScheme.Append("&isdemo=%%IsDemoVersion%%")
                    End If
                    If pScheme.ACSActive Then
                        pollScheme.AppendFormat("&acs_username={0}&acs_password={1}", acsUsernameCrypted, acsPasswordCrypted)
                    End If
                    pollScheme.Append(brandInfo)

                    Dim url As String
                    ' autoprovURL is joined directly to "poll.aspx", so it has to end with a path
                    ' separator for the path to be valid.
                    url = String.Format("{0}{1}?{2}", pLicense.autoprovURL, "poll.aspx", pollScheme.ToString)
                    Dim url2 As String
                    ' Only the first occurrence is replaced, ignoring case. If autoprovURL itself
                    ' contained "poll.aspx", that occurrence would be the one changed.
                    url2 = Replace(url, "poll.aspx", "poll2.aspx", 1, 1, CompareMethod.Text)

                    ' The list joined by "::" holds six copies of url (one plus five in the loop)
                    ' followed by six copies of url2, twelve entries in all.
                    Dim urls As New System.Text.StringBuilder
                    urls.Append(url)
                    Dim loopIndex As Integer
                    For loopIndex = 0 To 4
                        urls.Append("::")
                        urls.Append(url)
                    Next
                    For loopIndex = 0 To 5
                        urls.Append("::")
                        urls.Append(url2)
                    Next
                    ' The single-URL parameter is cleared and the list parameter is set, both with
                    ' overwrite on.
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\AutoProvisioning\KeepAlivePollFetchURL", "", True, True))
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\AutoProvisioning\KeepAlivePollFetchURLs", urls.ToString, True, True))

                    Dim wizardEnabled As Boolean
                    Dim strWizardUrl As String
                    Dim licWizardOnlyScheme As Boolean
                    Dim licWizardRequestOnly As Boolean
                    Dim licForceConf As Boolean
                    Dim licForceConfList As String

                    wizardEnabled = False
                    strWizardUrl = ""
                    ' These compiler values feed SetLicenseWizardValues. wizardEnabled and
                    ' strWizardUrl start as False and empty, and are what the next two parameters
                    ' publish.
                    licWizardOnlyScheme = params.ParamValueIsTrue("\CompilerValue\License\Wizard\Enabled")
                    licWizardRequestOnly = params.ParamValueIsTrue("\CompilerValue\License\Wizard\UseOnlyHttpRequests")
                    licForceConf = params.ParamValueIsTrue("\CompilerValue\License\Wizard\ForceLicenseURLs")
                    licForceConfList = params.GetParamValue("\CompilerValue\License\Wizard\ForceLicenseURLsList")

                    HelpersAutoprov.Software.SetLicenseWizardValues(wizardEnabled, strWizardUrl, pLicense.Licensing.Enabled, pLicense.autoprovURL, pScheme.GUID, licWizardOnlyScheme, licWizardRequestOnly, licForceConf, licForceConfList)
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             "\License\Wizard2\Enabled", CStr(IIf(wizardEnabled, 1, 0)), True, True))
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             "\License\Wizard2\Config", strWizardUrl, True, True))

                    ' When no contact URLs are configured, the default is "[URLS]::1=" followed by
                    ' the base URL, "contacts.aspx?id=<$tagstr>" and brandInfo.
                    strJugglerContacts = params.GetParamValue("\System\Contacts\ContactURLs")
                    If strJugglerContacts = "" Then strJugglerContacts = String.Format("[URLS]{0}1={1}{2}{3}", "::", pLicense.autoprovURL, "contacts.aspx?id=<$tagstr>", brandInfo)
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                        "\System\Contacts\ContactURLs", strJugglerContacts, True, True))

                    Dim licParams As String
                    licParams = ""
                    ' No message leaves the query empty. The expiry warning adds the license end
                    ' date as dd.MM.yyyy, and any other message sends only its numeric type and
                    ' the LCID.
                    If messageType = MessageTypes.ND_NO_MESSAGE_DEFAULT Then
                    ElseIf messageType = MessageTypes.GLOBAL_ERROR_WILL_EXPIRE_DATE_REACHED_BUT_LICENSE_IS_STILL_ACTIVE Then
                        licParams = String.Format("?type={0}&lcid={1}&expires={2}", CInt(messageType), pRequest.LCID, Format(pLicenseValidUntil, "dd.MM.yyyy"))
                    Else
                        licParams = String.Format("?type={0}&lcid={1}", CInt(messageType), pRequest.LCID)
                    End If
                    Dim licMessageUrl As String
                    licMessageUrl = String.Format("{0}{1}{2}{3}", pLicense.autoprovURL, "message.aspx", licParams, brandInfo)
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                        "\AutoProvisioning\AfterAutoProvImportedMessageInfoURL", licMessageUrl, True, True))

                    Dim bandWidthUrl As String
                    bandWidthUrl = String.Format("{0}{1}{2}", pLicense.autoprovURL, "bandWidth.aspx", brandInfo)
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\Media\Wizard\BandWidthURL", bandWidthUrl, True, True))

                    ' Polling is on only when the license poll timer is active and polling has not
                    ' been disabled for the scheme. DoTask already set disablePoll to False
                    ' wherever the license forbids disabling it.
                    Dim pollActive As Integer
                    pollActive = 1
                    If pLicense.activatePollTimer Then
                        If pLicense.allowDisablePolling And pScheme.disablePoll Then
                            pollActive = 0
                        End If
                    Else
                        pollActive = 0 ' If the license poll mechanism is disabled
                    End If
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\AutoProvisioning\KeepAlivePollActivated", CStr(pollActive), True, True))

                    Dim pollSeconds As Integer
                    ' The KeepAliveTimer must be available
                    pollSeconds = Math.Max(pLicense.pollTimer, pScheme.pollTimer)
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\AutoProvisioning\KeepAlivePollTimerSeconds", CStr(pollSeconds), True, True))


                    Dim brandFileName As String
                    brandFileName = params.GetParamValue("\CompilerValue\BrandFileName")
                    ' When a brand file is configured, the scheme GUID is used for both the window
                    ' message name and the single-instance mutex name, so each scheme gets its own
                    ' instance identity.
                    If brandFileName > "" Then
                        additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             "\System\ActivateParentInstanceWindowMessage", pScheme.GUID, True, True))
                        additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             "\System\OneInstanceMutexName", pScheme.GUID, True, True))
                    End If

                    ' A found account turns off custom login if it is enabled. If no account
                    ' matched but the scheme has accounts, the slot 0 password and remembered
                    ' login skips are removed, and the password fields are blanked with
                    ' remembering turned off, so the client has to log in.
                    If accountFound Then
                        If params.ParamValueIsTrue("\Accounts\CustomLogin\Enabled") Then
                            additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                                 "\Accounts\CustomLogin\Enabled", "0", True, True))
                        End If
                    ElseIf DevQueries.getSchemeAccountsCounter(pScheme.GUID) > 0 Then
                        params.RemoveSkipItem(
                                   String.Format("\Accounts\Account_{0}\Password", 0),
                                   SkipListValue.SkipList_RemoveItem)

                        params.RemoveSkipItem(
                                   String.Format("\Accounts\Account_{0}\RememberIntUsername", 0),
                                   SkipListValue.SkipList_RemoveItem)

                        additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             String.Format("\Accounts\Account_{0}\Password", 0), "", True, False))
                        additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             "\Accounts\Account_0\IntPassword", "", True, False))
                        additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                             "\Accounts\CustomLogin\RememberIntPassword", "0", True, False))
                        If params.ParamValueIsTrue(
                                       "\Accounts\CustomLogin\UseAutoProvFetchURL") Then
                            additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                                 "\Accounts\CustomLogin\RememberPassword", "0", True, False))
                        End If
                    End If

                End If

                ' license feature parameters
                companyName = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.CompanyName)
                ' A feature counts as enabled only when its license value is exactly "1". Disabled
                ' features are forced to "0" below, while enabled ones keep the configured value.
                ' The company name is always overwritten.
                videoEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.Video) = "1"
                recordingEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.Recording) = "1"
                conferenceEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.Conference) = "1"
                faxEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.Fax) = "1"
                multiSessionEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.MultiSession) = "1"
                chatEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.Chat) = "1"
                presenceEnabled = HelpersAutoprov.XLicense.GetParamValue(pLicense.Params, HelpersAutoprov.Params.Parameter.Presence) = "1"

                additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                     HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.CompanyName, False), companyName, True, True))
                If Not videoEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.Video, False), "0", True, True))
                End If
                If Not recordingEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.Recording, False), "0", True, True))
                End If
                If Not conferenceEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.Conference, False), "0", True, True))
                End If
                If Not faxEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.Fax, False), "0", True, True))
                End If
                If Not multiSessionEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.MultiSession, False), "0", True, True))
                End If
                If Not chatEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.Chat, False), "0", True, True))
                End If
                If Not presenceEnabled Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         HelpersAutoprov.Params.GetParamString(HelpersAutoprov.Params.Parameter.Presence, False), "0", True, True))
                End If

                ' The update URL is always added, with overwrite on, in every outcome including
                ' errors.
                additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                     "\Updates2\Config",
                                     pLicense.autoprovURL & "update.aspx?sessionid=<$sessionid>&str=<encrypt(aid=<$activation_id>;licid=<$license_id>;lcid=<$lcid>;tagstr=<$tagstr>;winuser=<$winuser>;localip=<$winlocalip>;vid=<$appversion>;user=<$username>,<$sessionid>)>",
                                     True, False))

                userLocation = params.GetParamValue("\System\Recording\UserLocation")
                If userLocation > "" Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\System\Recording\UserLocation", Replace(userLocation, "%%Username%%", pRequest.USER), True, True))
                End If
                autoLocation = params.GetParamValue("\System\Recording\AutoLocation")
                If autoLocation > "" Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended(
                                         "\System\Recording\AutoLocation", Replace(autoLocation, "%%Username%%", pRequest.USER), True, True))
                End If

                ' The first matching condition wins: an invalid license, any error, or
                ' FetchOnlyValidUserAccounts without a found account produces a demo
                ' configuration. Only a full success records a poll request, and the CInt there
                ' relies on LCID having been made numeric in RequestUrlParams.
                fetchOnlyValidUserAccounts = params.ParamValueIsTrue("\CompilerValue\FetchOnlyValidUserAccounts")
                If Not pLicense.isValidLicence Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended("\System\IsDemoVersion", "1", True, True))
                ElseIf errorType <> ErrorTypes.ND_NO_ERROR_DEFAULT Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended("\System\IsDemoVersion", "1", True, True))
                ElseIf fetchOnlyValidUserAccounts And Not accountFound Then
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended("\System\IsDemoVersion", "1", True, True))
                Else
                    additionalParams.Add(New AutoprovLibs.v2.libParams.AprParamExtended("\System\IsDemoVersion", "0", True, True))
                    DevQueries.addPollRequest(pRequest.LIC, CInt(pRequest.LCID), pScheme.GUID, "", False)
                End If

                ' ACS parameters are fetched only when both ACS credentials were sent and the
                ' scheme has ACS active and a server set. ACSActive was already limited by the
                ' license module in DoTask.
                If (pRequest.ACSUsername > "" And pRequest.ACSPassword > "") AndAlso (pScheme.ACSActive And pScheme.ACSServer > "") Then
                    RequestACSParams(params)
                End If

                ' Configured skip entries are merged in unless a skip with an equal name was added
                ' above, so the skips built here take priority.
                For Each skipItem As AutoprovLibs.v2.libParams.AprSkip In params.AprSkipList
                    If additionalSkips.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, skipItem.Name)) Is Nothing Then
                        additionalSkips.Add(skipItem)
                    End If
                Next

                ' Every base parameter that the scheme neither overrides nor skips gets a
                ' UseDefault skip entry.
                If params.BaseParams IsNot Nothing Then
                    For Each baseParam As AutoprovLibs.v2.libParams.AprParam In params.BaseParams.AprParams
                        If params.AprSkipList.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, baseParam.Name)) Is Nothing And
                           params.AprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, baseParam.Name)) Is Nothing Then
                            additionalSkips.Add(New AutoprovLibs.v2.libParams.AprSkip(baseParam.Name, SkipListValue.SkipList_UseDefault))
                        End If
                    Next
                End If

                ' TakeFromBase entries are changed to LinkedToOtherParam. When the scheme has a
                ' parameter with that name and the base has one too, the scheme's value is
                ' replaced by the base value.
                For Each skipItem As AutoprovLibs.v2.libParams.AprSkip In additionalSkips.FindAll(Function(x) x.ValueType = SkipListValue.SkipList_TakeFromBase)
                    Dim param As AutoprovLibs.v2.libParams.AprParam
                    skipItem.ValueType = SkipListValue.SkipList_LinkedToOtherParam
                    param = params.AprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, skipItem.Name))
                    If param IsNot Nothing Then
                        Dim baseParam As AutoprovLibs.v2.libParams.AprParam
                        baseParam = params.BaseParams.AprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, param.Name))
                        If baseParam IsNot Nothing Then
                            param.Value = baseParam.Value
                        End If
                    End If
                Next

                ' Merged only after every adjustment, so the additional parameters and skips are
                ' combined with the loaded set in one step.
                params.ConcatParams(additionalParams)
                params.ConcatSkips(additionalSkips)

                ' Brand parameters survive only when the license enables branding and the scheme
                ' is a brand.
                If Not pLicense.enableBranding Or Not pScheme.isBrand Then
                    RemoveBrandParams(params)
                End If

                '### remove unused skip parameters
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\Accounts\Account_0\PersistCallID")
                ' Removes these exact names from the skip list entirely, along with the Account_0
                ' entry above. Among them are the poll, timer, wizard and demo values computed
                ' here, so none of these names are sent in the skip list.
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\Accounts\Account_1\PersistCallID")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\Accounts\RegisterWizard\ConfigURLs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\Brand\PreCheckURLs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\AutoProvisioning\FetchURLs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\AutoProvisioning\KeepAlivePollActivated")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\AutoProvisioning\KeepAlivePollFetchURLs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\AutoProvisioning\KeepAlivePollTimerSeconds")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\CompilerValue\License\Wizard\AlternativeBrandIDs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\CompilerValue\License\Wizard\AlternativeXKY_1GUIDS")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\CompilerValue\License\Wizard\AlternativeXKY_2GUIDS")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\CompilerValue\License\Wizard\ForceLicenseURLsList")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\License\UnregisterConfig")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\License\Wizard\ConfigURLs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\License\Wizard\Enabled")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\Media\Monitoring\DedicatedMonitorIPs")
                params.AprSkipList.RemoveAll(Function(x) x.Name = "\System\IsDemoVersion")

                Dim strResponse As String
                ' The serialized parameters are used both for the echo page and for the log entry.
                strResponse = params.ToString
                ' Echo mode writes an HTML page and nothing else, so it neither logs the request
                ' nor sends the XML.
                If pRequest.echo Then
                    Dim info As New System.Text.StringBuilder
                    Dim PcInfoParams As System.Collections.ArrayList
                    Dim input As String
                    ' The five PC fields are joined and tested together, so the PC block appears
                    ' when any of them is non-empty. Each value is HTML-encoded before it is
                    ' shown.
                    If Not pRequest.WINUSER & pRequest.WORKGROUP & pRequest.DOMAIN & pRequest.COMNAME & pRequest.PCIP = "" Then
                        PcInfoParams = New System.Collections.ArrayList
                        PcInfoParams.Add("----------------- PC Info -----------------")
                        PcInfoParams.Add("\\Windows user=" & HttpUtility.HtmlEncode(pRequest.WINUSER))
                        PcInfoParams.Add("\\Workgroup=" & HttpUtility.HtmlEncode(pRequest.WORKGROUP))
                        PcInfoParams.Add("\\Domain=" & HttpUtility.HtmlEncode(pRequest.DOMAIN))
                        PcInfoParams.Add("\\Computer name=" & HttpUtility.HtmlEncode(pRequest.COMNAME))
                        PcInfoParams.Add("\\PC-IP=" & HttpUtility.HtmlEncode(pRequest.PCIP))
                        PcInfoParams.Add("")
                        PcInfoParams.Add("")

                        info.Append(HelpersObnorelPublic.Common.ArrayToString(PcInfoParams, "<br>"))
                    End If
                    If errorType <> ErrorTypes.ND_NO_ERROR_DEFAULT Then
                        info.Insert(0, "------------- Error Parameter -------------<br><br>")
                    Else
                        info.Insert(0, "------------- Phone Parameter -------------<br><br>")
                    End If

                    ' The text is encoded first so that markup in parameter values is shown rather
                    ' than interpreted. Then each "|" becomes a line break and each "::" becomes a
                    ' break followed by "#".
                    input = HttpUtility.HtmlEncode(strResponse)
                    input = Replace(input, "|", "<br>")
                    input = Replace(input, "::", "<br>#")

                    info.Append(input)
                    HTTP.ResponseString(info.ToString())
                Else
                    ' The normal path logs the scheme, account, request credentials, error type
                    ' and the full serialized response, then sends the XML.
                    Call DevQueries.addLog(
                                           pScheme.GUID, accountGUID, pRequest.LIC,
                                           pRequest.LCID, "", "", "", "",
                                           pRequest.DISPLAY, pRequest.USER, pRequest.AUTH,
                                           pRequest.PASSWORD, pRequest.INTUSERNAME, pRequest.INTPASSWORD,
                                           errorType, strResponse)
                    GenerateXML(params)

                End If

            End Sub

            ''' <summary>
            ''' Writes a skip_list element and a params element, with one param element per entry,
            ''' each carrying name and value attributes. Index 1 of ChildNodes is taken as the root,
            ''' so XmlInitXmlDoc must produce exactly one node before the root element.
            ''' </summary>
            Private Shared Sub GenerateXML(params As libParams)
                Dim XmlDoc As System.Xml.XmlDocument
                Dim XmlSkipRoot As System.Xml.XmlNode
                Dim XmlParamsRoot As System.Xml.XmlNode

                XmlDoc = XmlInitXmlDoc("enterprise_provisioning_configuration")
                XmlSkipRoot = XmlAppendNode(XmlDoc, XmlDoc.ChildNodes(1), "skip_list", "")
                XmlParamsRoot = XmlAppendNode(XmlDoc, XmlDoc.ChildNodes(1), "params", "")

                ' The skip entries are written before the parameters, each in its list order.
                For Each skipValue As libParams.AprSkip In params.AprSkipList
                    XmlAppendNode(XmlDoc, XmlSkipRoot, "param", GetXmlParamAttributes(skipValue.Name, skipValue.Value), "")
                Next
                For Each paramValue As libParams.AprParam In params.AprParams
                    XmlAppendNode(XmlDoc, XmlParamsRoot, "param", GetXmlParamAttributes(paramValue.Name, paramValue.Value), "")
                Next
                ' Sends the document as a download under a fixed file name.
                XmlResponseToDownload(XmlDoc, "sasad.xml")
            End Sub

            ''' <summary>
            ''' Returns the two attributes in a fixed order, name first and then value.
            ''' </summary>
            Private Shared Function GetXmlParamAttributes(paramName As String, paramValue As String) As Generic.List(Of XmlBuilder.XmlNodeAttribute)
                Dim retVal As Generic.List(Of XmlBuilder.XmlNodeAttribute)
                retVal = New Generic.List(Of XmlBuilder.XmlNodeAttribute)
                retVal.Add(New XmlBuilder.XmlNodeAttribute("name", paramName))
                retVal.Add(New XmlBuilder.XmlNodeAttribute("value", paramValue))
                Return retVal
            End Function

            ''' <summary>
            ''' Requests parameters from the scheme's ACS server using the request's ACS
            ''' credentials. Each returned value is set on params and linked in the skip list so
            ''' later fetches do not overwrite it. When paramList is Nothing, params is left
            ''' unchanged.
            ''' </summary>
            Private Shared Sub RequestACSParams(ByRef params As libParams)
                Dim writeLogFile As Boolean
                Dim path As String
                Dim useCachedControlRequest As Boolean
                Dim paramList As ArrayList

                writeLogFile = g_WC_ACS_REQUESTS_LOG_BOOTSTRAP = 1
                useCachedControlRequest = False
                path = System.IO.Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, g_WC_ACS_REQUESTS_LOG_FOLDER)
                paramList = ACS.RequestParams(pScheme.ACSServer, pScheme.GUID, pRequest.LIC, CInt(pRequest.LCID), pRequest.ACSUsername, pRequest.ACSPassword, EventCodes.ND_NO_EVENT_DEFAULT, writeLogFile, useCachedControlRequest, path)

                Dim acsParam As HelpersAutoprov.ACS.ACSParam
                Dim paramName As String
                Dim paramValue As String

                If paramList IsNot Nothing Then
                    For Each acsParam In paramList
                        paramName = ""
                        paramValue = acsParam.Value

                        ' FaultCode and FaultString are moved under the ACSAuth error path, and
                        ' "Error" leaves paramName empty so it is dropped. Every other name is
                        ' used as it comes.
                        If acsParam.Name = "FaultCode" Then
                            paramName = "\ProjectSpecial\ACSAuth\ErrorCode\FaultCode"
                        ElseIf acsParam.Name = "FaultString" Then
                            paramName = "\ProjectSpecial\ACSAuth\ErrorCode\FaultString"
                        ElseIf acsParam.Name = "Error" Then
                        Else
                            paramName = acsParam.Name
                        End If
                        If paramName > "" Then
                            params.SetParamValue(paramName, paramValue, True, True)

                            ' Don't overwrite by fetch
                            Call params.SetSkipValue(paramName, SkipListValue.SkipList_LinkedToOtherParam, True, True)
                        End If
                    Next
                End If

            End Sub

            ''' <summary>
            ''' Removes every parameter whose name matches an entry in the brand list, comparing
            ''' with StringsEqual. Skip entries for those names are left in place.
            ''' </summary>
            Private Shared Sub RemoveBrandParams(ByRef params As libParams)
                For Each defaultParam As String In AutoprovConsts.Params.BrandParams
                    params.AprParams.RemoveAll(Function(x) HelpersObnorelPublic.Common.StringsEqual(defaultParam, x.Name))
                Next
            End Sub


        End Class
    End Class

    ' ---------------------------------------------------------------------------------------------

    Public Class Encryption
        '#### Encryption

        Public Shared Sub DoTask()
            ' Returns the Base64 encryption of a fixed 40-character ASCII string. Its 40 bytes are
            ' zero-padded to 48, three 16-byte blocks, which encode to 64 Base64 characters.
            HTTP.ResponseString(Encrypt.String2String2("0123456789012345678901234567890123456789"))
        End Sub

        ''' <summary>
        ''' Its only public entry point is String2String2, which chains AESEncrypt and ToBase64.
        ''' </summary>
        Public Class Encrypt
            'Plain Text's encryption method
            Private Shared Function AESEncrypt(ByVal inString As String) As Byte()

                ' AES with 128-bit blocks and keys, CBC mode and zero padding, with the IV set to
                ' the key bytes. The key string must give exactly 16 ASCII bytes to match KeySize.
                Dim aesCryptoServiceProvider As New System.Security.Cryptography.AesCryptoServiceProvider

                aesCryptoServiceProvider.BlockSize = 128
                aesCryptoServiceProvider.KeySize = 128
                ' Zero padding adds a block only when the length is not a multiple of 16. For
                ' example, 40 bytes become 48 while 32 stay 32, and trailing zero bytes cannot be
                ' told apart from padding when decrypting.
                aesCryptoServiceProvider.Padding = System.Security.Cryptography.PaddingMode.Zeros
                aesCryptoServiceProvider.Mode = System.Security.Cryptography.CipherMode.CBC
                aesCryptoServiceProvider.Key = System.Text.Encoding.ASCII.GetBytes("PLACEHOLDER_KEY!")
                aesCryptoServiceProvider.IV = aesCryptoServiceProvider.Key

                ' ASCII encoding turns every character outside ASCII into "?" before encryption.
                Dim buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(inString)
                Return aesCryptoServiceProvider.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length)

            End Function

            ''' <summary>
            ''' Returns an empty string for Nothing or an empty array instead of calling the
            ''' converter.
            ''' </summary>
            Private Shared Function ToBase64(ByVal inBytes As Byte()) As String
                If Not inBytes Is Nothing AndAlso inBytes.Length > 0 Then
                    Return Convert.ToBase64String(inBytes, Base64FormattingOptions.None)
                Else
                    Return ""
                End If
            End Function

            ''' <summary>
            ''' Formats each byte as lowercase "0x" hex followed by a space, so {31, 255} gives
            ''' "0x1f 0xff " with a trailing space. Nothing or an empty array gives "".
            ''' </summary>
            Private Shared Function ToHexString(ByVal inBytes As Byte()) As String
                If Not inBytes Is Nothing AndAlso inBytes.Length > 0 Then
                    Dim sb As New Text.StringBuilder
                    Dim b As Byte
                    For Each b In inBytes
                        sb.AppendFormat("0x{0:x2} ", b)
                    Next
                    Return sb.ToString
                Else
                    Return ""
                End If

            End Function


            Public Shared Function String2String2(inString As String) As String
                Return ToBase64(AESEncrypt(inString))
            End Function

        End Class ' Encrypt

    End Class ' Encryption

    Public Enum RequestType
        Licensing = 6021
    End Enum

End Class ' Dev
