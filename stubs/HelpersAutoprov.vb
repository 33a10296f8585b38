' Stand-in for the maker's helper library HelpersAutoprov, which can't be had:
' only the members that src/ calls, written from those callers.
Namespace HelpersAutoprov

    Namespace Enums
        Public Enum MessageTypes
            ND_NO_MESSAGE_DEFAULT = 0
            GLOBAL_ERROR_NO_LICENSE
            GLOBAL_ERROR_NO_SCHEME
            GLOBAL_ERROR_NO_CONFIGURATION
            GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
            GLOBAL_ERROR_WILL_EXPIRE_DATE_REACHED_BUT_LICENSE_IS_STILL_ACTIVE
            ENTERPRISE_ERROR_2
            ENTERPRISE_ERROR_CUSTOMER_WILL_EXPIRE
        End Enum

        Public Enum ErrorTypes
            ND_NO_ERROR_DEFAULT = 0
            GLOBAL_ERROR_NO_SCHEME_NO_ID
            GLOBAL_ERROR_NO_SCHEME_NO_SCHEME
            GLOBAL_ERROR_NO_SCHEME_UNABLE_TO_FIND_CONTACT
            GLOBAL_ERROR_GENERATING_CONFIG_NO_PARAMS
            GLOBAL_ERROR_MAX_LICENSES_REACHED_ON_BACKOFFICE
            ENTERPRISE_ERROR_3
        End Enum

        Public Enum EventCodes
            ND_NO_EVENT_DEFAULT = 0
        End Enum

        Public Enum SkipListValue
            SkipList_UseDefault
            SkipList_LinkedToOtherParam
            SkipList_TakeFromBase
            SkipList_RemoveItem
        End Enum
    End Namespace

    Public Class XLicense
        Public Class Enums
            Public Enum Modules
                ACS
            End Enum
        End Class

        Public Class Brand
            Public Property BrandID As Integer
            Public Property BrandName As String = ""
            Public Property Enabled As Boolean
        End Class

        Public Class LicensingSettings
            Public Property Enabled As Boolean
        End Class

        ' A new Lic is the licence as it stands when none is loaded: not valid, seats -1,
        ' no modules, no parameters. No licence is loaded here, so none is ever valid.
        Public Class Lic
            Public ReadOnly Property isValidLicence As Boolean
            Public ReadOnly Property Modules As New List(Of Enums.Modules)
            Public ReadOnly Property Params As New Dictionary(Of HelpersAutoprov.Params.Parameter, String)
            Public Property saltKey As String = ""
            Public Property seats As Integer = -1
            Public Property autoprovURL As String = ""
            Public Property Brands As New List(Of Brand) From {New Brand}
            Public Property pollTimer As Integer
            Public Property activatePollTimer As Boolean
            Public Property allowDisablePolling As Boolean
            Public Property enableFallback As Boolean
            Public Property serverGUID As String = ""
            Public Property AppendIsDemoToPollFetchURL As Boolean
            Public Property Licensing As New LicensingSettings
            Public Property enableBranding As Boolean
        End Class

        Public Shared Function ModuleIsenabled(lic As Lic, licenceModule As Enums.Modules) As Boolean
            Return lic.isValidLicence AndAlso lic.Modules.Contains(licenceModule)
        End Function

        Public Shared Function GetParamValue(params As Dictionary(Of HelpersAutoprov.Params.Parameter, String), parameter As HelpersAutoprov.Params.Parameter) As String
            Dim value As String = ""
            params.TryGetValue(parameter, value)
            Return value
        End Function
    End Class

    Public Class Params
        Public Enum Parameter
            CompanyName
            Video
            Recording
            Conference
            Fax
            MultiSession
            Chat
            Presence
        End Enum

        ' The client's parameter that holds a licence feature.
        Public Shared Function GetParamString(parameter As Parameter, shortName As Boolean) As String
            Return "\License\" & parameter.ToString
        End Function
    End Class

    Public Class Common
        Public Enum GetAutoprovUrlCaller
            [Default]
        End Enum

        ' This server's base URL, taken from the current request, ending in "/".
        Public Shared Function GetAutoprovURL(caller As GetAutoprovUrlCaller) As String
            Dim request As HttpRequest = HttpContext.Current.Request
            Return String.Format("{0}://{1}{2}", request.Url.Scheme, request.Url.Authority, VirtualPathUtility.AppendTrailingSlash(request.ApplicationPath))
        End Function
    End Class

    Public Class Software
        Public Shared Sub SetLicenseWizardValues(ByRef enabled As Boolean, ByRef url As String, licensingEnabled As Boolean, autoprovURL As String, schemeGUID As String,
                                                 wizardOnlyScheme As Boolean, requestOnly As Boolean, forceConf As Boolean, forceConfList As String)
            enabled = licensingEnabled Or wizardOnlyScheme
            If Not enabled Then
                url = ""
            ElseIf forceConf And forceConfList > "" Then
                url = forceConfList
            Else
                url = String.Format("{0}license.aspx?sch={1}", autoprovURL, schemeGUID)
            End If
        End Sub
    End Class

    Public Class LICID
        ' Leaves a language id that names a culture .NET knows, otherwise sets 1033.
        Public Shared Sub ParseLICID(ByRef lcid As String, source As String)
            Try
                Globalization.CultureInfo.GetCultureInfo(CInt(lcid))
            Catch ex As Exception
                lcid = "1033"
            End Try
        End Sub
    End Class

    ' The ACS is a server that commands devices and is not rebuilt: this plain stand-in
    ' answers Nothing, as when no ACS is reachable.
    Public Class ACS
        Public Class ACSParam
            Public Property Name As String
            Public Property Value As String
        End Class

        Public Shared Function RequestParams(server As String, schemeGUID As String, lic As String, lcid As Integer, user As String, password As String,
                                             eventCode As Enums.EventCodes, writeLogFile As Boolean, useCachedControlRequest As Boolean, logPath As String) As ArrayList
            Return Nothing
        End Function
    End Class

End Namespace
