' Stand-in for the maker's helper library HelpersObnorelPublic, which can't be had:
' only the members that src/ calls, written from those callers.
Namespace HelpersObnorelPublic

    Public Class Common
        Public Shared Function StringsEqual(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function ArrayToString(list As ArrayList, separator As String) As String
            Return String.Join(separator, list.ToArray())
        End Function
    End Class

    Public Class HTTP
        Public Shared Sub ResponseString(text As String)
            HttpContext.Current.Response.Write(text)
        End Sub
    End Class

    ' The database of web.config's connection string "Security" (SQLite through Mono.Data.Sqlite).
    Public Class SQL2
        Public Shared Function DbIsAccessible() As Boolean
            Try
                GetDataTable("SELECT COUNT(*) FROM sqlite_master")
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' Values bind in order to @p0, @p1, ...
        Public Shared Function GetDataTable(sql As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using command As Mono.Data.Sqlite.SqliteCommand = CreateCommand(sql, values), connection As Mono.Data.Sqlite.SqliteConnection = command.Connection
                Call New Mono.Data.Sqlite.SqliteDataAdapter(command).Fill(table)
            End Using
            Return table
        End Function

        Public Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using command As Mono.Data.Sqlite.SqliteCommand = CreateCommand(sql, values), connection As Mono.Data.Sqlite.SqliteConnection = command.Connection
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function CreateCommand(sql As String, values() As Object) As Mono.Data.Sqlite.SqliteCommand
            Dim connection As New Mono.Data.Sqlite.SqliteConnection(Configuration.ConfigurationManager.ConnectionStrings("Security").ConnectionString)
            connection.Open()
            Dim command As Mono.Data.Sqlite.SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            For index As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & index, values(index))
            Next
            Return command
        End Function
    End Class

    Namespace XML
        Public Class XmlBuilder
            Public Class XmlNodeAttribute
                Public Property Name As String
                Public Property Value As String

                Public Sub New(name As String, value As String)
                    Me.Name = name
                    Me.Value = value
                End Sub
            End Class

            ' The declaration, then the root element: ChildNodes(1) is the root.
            Public Shared Function XmlInitXmlDoc(rootName As String) As System.Xml.XmlDocument
                Dim doc As New System.Xml.XmlDocument
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, value As String) As System.Xml.XmlNode
                Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute), value)
            End Function

            Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attributes As List(Of XmlNodeAttribute), value As String) As System.Xml.XmlNode
                Dim node As System.Xml.XmlElement = doc.CreateElement(name)
                For Each attribute As XmlNodeAttribute In attributes
                    node.SetAttribute(attribute.Name, attribute.Value)
                Next
                If value > "" Then node.InnerText = value
                Return parent.AppendChild(node)
            End Function

            Public Shared Sub XmlResponseToDownload(doc As System.Xml.XmlDocument, fileName As String)
                Dim response As HttpResponse = HttpContext.Current.Response
                response.ContentType = "text/xml"
                response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
                response.Write(doc.OuterXml)
            End Sub
        End Class
    End Namespace

End Namespace
