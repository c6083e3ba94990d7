Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Session, script, log and date helpers shared by the pages.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' Sends the browser to the sign-in page that web.config names when no user is signed in.
        ''' </summary>
        Public Sub CheckSession()
            If Len(HttpContext.Current.Session("UserCode")) <= 0 Then
                HttpContext.Current.Response.Redirect(ConfigurationManager.AppSettings("LoginUrl"))
            End If
        End Sub

        ''' <summary>
        ''' Registers the script through the ScriptManager under a fresh key, so that it also runs
        ''' after a partial postback: True as a startup script, False as a client script block.
        ''' </summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal startup As Boolean)
            Dim key As String = Guid.NewGuid().ToString()
            script &= ";"
            If startup Then
                ScriptManager.RegisterStartupScript(page, page.GetType(), key, script, True)
            Else
                ScriptManager.RegisterClientScriptBlock(page, page.GetType(), key, script, True)
            End If
        End Sub

        ''' <summary>
        ''' Appends one line to the log file that web.config names; never throws.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal s1 As String, ByVal s2 As String)
            Try
                Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message
                If ex IsNot Nothing Then line &= " | " & ex.GetType().Name & ": " & ex.Message
                If s1 <> "" Then line &= " | " & s1
                If s2 <> "" Then line &= " | " & s2
                File.AppendAllText(Hosting.HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile")), line & Environment.NewLine)
            Catch
            End Try
        End Sub

        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            Return CDate(value).ToString(format, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
