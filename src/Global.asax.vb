Imports HelpersObnorelPublic.SQL2

Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        ' No licence is loaded: the licence object as it stands then, which is not valid.
        Application("AppVarName_License") = New HelpersAutoprov.XLicense.Lic
        Dim schemes As New DataTable
        If DbIsAccessible() Then schemes = GetDataTable("SELECT GUID FROM Schemes")
        schemes.TableName = "PollSchemes"
        Dim pollData As New DataSet
        pollData.Tables.Add(schemes)
        Application("AppVarName_PollData") = pollData
    End Sub
End Class
