' Stand-in for the hospital system's sign-in, which is not part of this program: it sets Session("UserCode")
' and returns to the page that asked for it. An empty user code is refused.
Imports System.Web.UI.HtmlControls

Partial Public Class Login
    Inherits System.Web.UI.Page
    Protected WithEvents txtUserCode As HtmlInputText
    Protected WithEvents btnLogin As HtmlInputButton
    Protected WithEvents lblError As HtmlGenericControl

    Protected Sub btnLogin_ServerClick(sender As Object, e As EventArgs) Handles btnLogin.ServerClick
        If txtUserCode.Value.Trim() = "" Then
            lblError.InnerText = "Enter a user code"
            Exit Sub
        End If
        Session("UserCode") = txtUserCode.Value.Trim()
        Response.Redirect(If(Request.QueryString("ReturnUrl"), "~/EMR/RadiologyOrderingMaster.aspx"))
    End Sub
End Class
