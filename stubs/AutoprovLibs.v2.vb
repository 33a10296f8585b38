' Stand-in for the maker's library AutoprovLibs.v2, which can't be had: only the members
' that src/ calls, written from those callers, on the tables of src/App_Data/schema.sql.
Namespace AutoprovLibs.v2

    Public Class libParams
        Public Class AprParam
            Public Property Name As String
            Public Property Value As String

            Public Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Class AprParamExtended
            Inherits AprParam
            Public Property Overwrite As Boolean
            Public Property AddIfMissing As Boolean

            Public Sub New(name As String, value As String, overwrite As Boolean, addIfMissing As Boolean)
                MyBase.New(name, value)
                Me.Overwrite = overwrite
                Me.AddIfMissing = addIfMissing
            End Sub
        End Class

        Public Class AprSkip
            Public Property Name As String
            Public Property ValueType As HelpersAutoprov.Enums.SkipListValue

            Public Sub New(name As String, valueType As HelpersAutoprov.Enums.SkipListValue)
                Me.Name = name
                Me.ValueType = valueType
            End Sub

            ' The number of ValueType, as the key's XML writes it.
            Public ReadOnly Property Value As String
                Get
                    Return CInt(ValueType).ToString
                End Get
            End Property
        End Class

        Public Property AprParams As New List(Of AprParam)
        Public Property AprSkipList As New List(Of AprSkip)
        Public Property BaseParams As libParams

        ' The scheme's parameters (the group's rows override the scheme's), its skip list and the base parameters.
        Public Shared Function GetParams(schemeGUID As String, groupGUID As String) As libParams
            Dim result As New libParams
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(
                    "SELECT Name, Value FROM Params WHERE SchemeGUID = @p0 AND GroupGUID IN ('', @p1) ORDER BY GroupGUID <> '', rowid",
                    schemeGUID, groupGUID).Rows
                result.SetParamValue(row("Name"), row("Value"), True, True)
            Next
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable("SELECT Name, Value FROM SkipList WHERE SchemeGUID = @p0 ORDER BY rowid", schemeGUID).Rows
                result.SetSkipValue(row("Name"), CInt(row("Value")), True, True)
            Next
            result.BaseParams = GetParams(HelpersAutoprov.Enums.MessageTypes.ND_NO_MESSAGE_DEFAULT)
            Return result
        End Function

        ' The base parameter set alone: the rows stored without a scheme.
        Public Shared Function GetParams(messageType As HelpersAutoprov.Enums.MessageTypes) As libParams
            Dim result As New libParams
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable("SELECT Name, Value FROM Params WHERE SchemeGUID IS NULL ORDER BY rowid").Rows
                result.SetParamValue(row("Name"), row("Value"), True, True)
            Next
            Return result
        End Function

        Public Function GetParamValue(name As String) As String
            Dim param As AprParam = AprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, name))
            Return If(param Is Nothing, "", param.Value)
        End Function

        Public Function ParamValueIsTrue(name As String) As Boolean
            Dim value As String = GetParamValue(name)
            Return value = "1" OrElse HelpersObnorelPublic.Common.StringsEqual(value, "true")
        End Function

        Public Sub ConcatParams(list As List(Of AprParamExtended))
            For Each item As AprParamExtended In list
                SetParamValue(item.Name, item.Value, item.Overwrite, item.AddIfMissing)
            Next
        End Sub

        Public Sub SetParamValue(name As String, value As String, overwrite As Boolean, addIfMissing As Boolean)
            Dim param As AprParam = AprParams.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, name))
            If param Is Nothing Then
                If addIfMissing Then AprParams.Add(New AprParam(name, value))
            ElseIf overwrite Then
                param.Value = value
            End If
        End Sub

        Public Sub ConcatSkips(list As List(Of AprSkip))
            For Each item As AprSkip In list
                SetSkipValue(item.Name, item.ValueType, True, True)
            Next
        End Sub

        Public Sub SetSkipValue(name As String, value As HelpersAutoprov.Enums.SkipListValue, overwrite As Boolean, addIfMissing As Boolean)
            Dim skip As AprSkip = AprSkipList.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, name))
            If skip Is Nothing Then
                If addIfMissing Then AprSkipList.Add(New AprSkip(name, value))
            ElseIf overwrite Then
                skip.ValueType = value
            End If
        End Sub

        ' The skip entry takes the value that tells the client to drop it from its own skip list.
        Public Sub RemoveSkipItem(name As String, value As HelpersAutoprov.Enums.SkipListValue)
            SetSkipValue(name, value, True, True)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join("|", AprParams.Select(Function(x) x.Name & "=" & x.Value))
        End Function
    End Class

    Namespace Structures.DB
        Public Class Scheme
            Public Property GUID As String = ""
            Public Property disablePoll As Boolean
            Public Property ACSActive As Boolean
            Public Property ACSServer As String = ""
            Public Property forceDisplayName As Boolean
            Public Property forceUsername As Boolean
            Public Property forceAuthUsername As Boolean
            Public Property forcePassword As Boolean
            Public Property validUntil As Date
            Public Property pollTimer As Integer
            Public Property maxLicences As Integer
            Public Property isBrand As Boolean

            Public Sub New()
            End Sub

            ' Filled from a row of the table Schemes; Nothing gives the empty scheme.
            Public Sub New(row As DataRow)
                If row Is Nothing Then Exit Sub
                GUID = row("GUID")
                disablePoll = row("disablePoll")
                ACSActive = row("ACSActive")
                ACSServer = row("ACSServer")
                forceDisplayName = row("forceDisplayName")
                forceUsername = row("forceUsername")
                forceAuthUsername = row("forceAuthUsername")
                forcePassword = row("forcePassword")
                If Not IsDBNull(row("validUntil")) Then validUntil = CDate(row("validUntil"))
                pollTimer = row("pollTimer")
                maxLicences = row("maxLicences")
                isBrand = row("isBrand")
            End Sub
        End Class

        Public Class AccountCredentials
            Public Property CredentialsIndex As Integer
            Public Property DisplayName As String
            Public Property Username As String
            Public Property AuthUsername As String
            Public Property Password As String
        End Class
    End Namespace

    Namespace Queries
        Public Class Accounts
            ' The account's extra credentials, by index.
            Public Shared Function GetAccountCredentials(accountGUID As String) As List(Of Structures.DB.AccountCredentials)
                Dim result As New List(Of Structures.DB.AccountCredentials)
                For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(
                        "SELECT * FROM AccountCredentials WHERE AccountGUID = @p0 ORDER BY CredentialsIndex", accountGUID).Rows
                    result.Add(New Structures.DB.AccountCredentials With {.CredentialsIndex = row("CredentialsIndex"), .DisplayName = row("DisplayName"),
                               .Username = row("Username"), .AuthUsername = row("AuthUsername"), .Password = row("Password")})
                Next
                Return result
            End Function
        End Class
    End Namespace

End Namespace
