' Stand-in for the larger program's sign-in, which is not part of this page and is not rebuilt:
' it checks no password. It takes a user code, a hospital code and a user name, puts them into the
' session as the real sign-in does, and sends the browser back to the page (or to ReturnUrl).
Public Class StubLogin
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.HttpMethod <> "POST" Then Return
        Session("UserCode") = Request.Form("UserCode")
        Session("HoCode") = Request.Form("HoCode")
        Session("UserName") = Request.Form("UserName")
        Dim target As String = Request.QueryString("ReturnUrl")
        If String.IsNullOrEmpty(target) OrElse Not target.StartsWith("/") Then target = "~/src/LR_ResultVerificationHome.aspx?Module=LR"
        Response.Redirect(target, False)
    End Sub
End Class
