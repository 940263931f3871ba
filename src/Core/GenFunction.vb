Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Sysatro.CAS.Core
    Public Class GenFunction
        ' Sends a request without a signed-in user to the sign-in page, which returns to it.
        Public Sub CheckSession()
            Dim ctx As HttpContext = HttpContext.Current
            If ctx.Session("UserCode") Is Nothing Then
                ctx.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(ctx.Request.RawUrl))
            End If
        End Sub

        ' Registers a script that runs once the form's controls exist, on full and asynchronous postbacks.
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTag As Boolean)
            If addScriptTag Then
                script = "$(document).ready(function() {   " + script + "});"
            End If
            ' Startup scripts share one script block: the ";" ends a call such as "Setwindow()".
            ScriptManager.RegisterStartupScript(page, page.GetType(), Guid.NewGuid().ToString(), script & ";", True)
        End Sub

        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal source As String, ByVal userCode As String)
            IO.File.AppendAllText(HttpRuntime.AppDomainAppPath & "App_Data/Error.log", Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & source & " " & userCode & vbLf & ex.ToString() & vbLf)
        End Sub
    End Class
End Namespace
