Public Class Queries2
    Public Class XWCG
        ' The row of the scheme whose ID is the request's id, Nothing when there is none.
        Public Shared Function getScheme(id As String) As DataRow
            Return DevQueries.FirstRow(HelpersObnorelPublic.SQL2.GetDataTable("SELECT * FROM Schemes WHERE ID = @p0", id))
        End Function
    End Class
End Class
