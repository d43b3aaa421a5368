' Handles application-level events, but only the error handler has code. A failed request is
' answered with status 404, either as an empty HTML response or by transferring to AlroTix.aspx.
Imports System.Web
Imports CDNAPI

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
  
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
 
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
    
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
      
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' ex is Nothing when the innermost exception is not an HttpException, which leads to the
        ' Else branch.
        Dim ex As HttpException = TryCast(Server.GetLastError().GetBaseException(), HttpException)
        Dim url As String = Request.Url.ToString()
        ' A URL containing characters such as angle brackets, quotes, percent or semicolon gets a
        ' bare 404, whatever the error was.
        If (Text.RegularExpressions.Regex.IsMatch(url, "<|>|[|(|)|\|[|]|%|;|'|""|""+")) Then
            Response.ContentType = "text/html"
            Response.StatusCode = 404
            ' Response.End completes the request; Return keeps the checks below from running for
            ' a matched address.
            Response.End()
            Return
        End If
        If (ex IsNot Nothing AndAlso ex.GetHttpCode() = 404) Then
            Response.StatusCode = ex.GetHttpCode()
            ' The page renders within the same request, so the client keeps its URL and the 404
            ' status.
            Server.Transfer("/AlroTix.aspx")
        Else
            ' Every other error, including server failures, is also reported as 404.
            Response.ContentType = "text/html"
            Response.StatusCode = 404
            Response.End()
        End If
     
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

End Class
