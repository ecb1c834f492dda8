Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction
        ' Sends a request with no signed-in CRM user to the sign-in page, which returns to this address.
        Public Sub CheckCRMSession()
            Dim _context As HttpContext = HttpContext.Current
            If _context.Session("UserCode") Is Nothing Then
                _context.Response.Redirect(ConfigurationManager.AppSettings("CRMLoginPage") & "?ReturnUrl=" & HttpUtility.UrlEncode(_context.Request.RawUrl))
            End If
        End Sub

        ' blnOwnKey: True registers the script under a key of its own, so it runs beside the others;
        ' False under the one message key, so a later message replaces an earlier one.
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal blnOwnKey As Boolean)
            Dim strKey As String = If(blnOwnKey, Guid.NewGuid.ToString, "ShowMessage")
            ' The closing semicolon keeps each script a statement of its own when they are joined.
            ScriptManager.RegisterStartupScript(page, page.GetType, strKey, script & ";" & vbCrLf, True)
        End Sub

        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal strInfo1 As String, ByVal strInfo2 As String)
            Dim strPath As String = HttpContext.Current.Server.MapPath("~/App_Data")
            IO.Directory.CreateDirectory(strPath)
            IO.File.AppendAllText(IO.Path.Combine(strPath, "ErrorLog.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & strInfo1 & " " & strInfo2 & vbCrLf & ex.ToString & vbCrLf)
        End Sub
    End Class
End Namespace
