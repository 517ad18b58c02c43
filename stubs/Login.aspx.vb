' Sign-in stand-in: the larger program's sign-in is not part of this project. It takes any user ID,
' with no password and no users, stores it where GenFunction.CheckSession reads it and returns to
' ReturnUrl.
Partial Public Class Login : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.HttpMethod = "POST" Then
            Session("UserID") = Request.Form("UserID")
            Response.Redirect(If(Request.QueryString("ReturnUrl"), "~/PostOperativeChecklist.aspx"))
        End If
    End Sub

End Class
