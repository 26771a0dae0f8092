Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction

        ' Sends a browser with no signed-in user to the sign-in page, which brings it back here.
        Public Sub CheckSession()
            Dim context = HttpContext.Current
            If String.IsNullOrEmpty(Convert.ToString(context.Session("UserCode"))) Then
                context.Response.Redirect("login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
            End If
        End Sub

        ' Registered through the ScriptManager, so the script runs after a full postback and after an UpdatePanel's partial one.
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal scriptHasTags As Boolean)
            ScriptManager.RegisterStartupScript(page, page.GetType(), Guid.NewGuid().ToString(), script, Not scriptHasTags)
        End Sub

        Public Function ConvertToDate(ByVal value As Object, ByRef result As DateTime, ByVal format As String) As Boolean
            Return DateTime.TryParseExact(Convert.ToString(value), format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            Dim result As DateTime
            If TypeOf value Is DateTime Then
                result = value
            ElseIf Not DateTime.TryParse(Convert.ToString(value), result) Then
                Return ""
            End If
            Return result.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ' Appends to the file that the appSetting LogFile names.
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal userCode As String, ByVal moduleName As String)
            Dim path = HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            IO.File.AppendAllText(path, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}{4}{5}{4}", DateTime.Now, userCode, moduleName, message, Environment.NewLine, ex))
        End Sub

    End Class
End Namespace
