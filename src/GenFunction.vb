Imports System.IO
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Shared page helpers: the session check, the error log and client scripts.
''' </summary>
Public Class GenFunction

    ''' <summary>
    ''' Sends a request without a signed-in user to the sign-in page, which returns to the URL
    ''' asked for. The redirect ends the request, so the page goes no further.
    ''' </summary>
    Public Sub CheckSession()
        Dim context As HttpContext = HttpContext.Current
        If context.Session("UserID") Is Nothing Then
            context.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
        End If
    End Sub

    ''' <summary>
    ''' Appends one entry (the time, the message and the exception) to App_Data/ErrorLog.txt.
    ''' </summary>
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal moduleName As String, ByVal formName As String)
        Dim logPath As String = HttpContext.Current.Server.MapPath("~/App_Data/ErrorLog.txt")
        File.AppendAllText(logPath, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & moduleName & " " & formName & " " & message & Environment.NewLine & ex.ToString & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Registers a script to run in the browser when the page arrives, also after a partial
    ''' postback of an UpdatePanel.
    ''' </summary>
    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
        ScriptManager.RegisterStartupScript(page, page.GetType(), "RunScript", script, addScriptTags)
    End Sub

End Class
