' Maps the three pages to their tasks (registered in web.config).
Public Class Handler
    Implements IHttpHandler

    ''' <summary>
    ''' The handler holds no fields, so one reused instance serves every request with no shared
    ''' state.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Only the lower-cased file name is compared, and any other name writes nothing.
        Select Case IO.Path.GetFileName(context.Request.FilePath).ToLowerInvariant()
            Case "getconfig.aspx"
                Dev.GetConfig.DoTask()
            Case "encryption.aspx"
                Dev.Encryption.DoTask()
            Case "services.aspx"
                Dev.Services.DoTask()
        End Select
    End Sub
End Class
