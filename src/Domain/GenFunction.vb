Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Helpers the pages share: the session check, date parsing, the error log and client scripts.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' Ends the request, telling the user that the session has expired, when no signed-in user is in the session.
        ''' What the caller's Catch writes after that is not sent.
        ''' </summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session Is Nothing OrElse String.IsNullOrEmpty(CStr(context.Session("UserCode"))) Then
                context.Response.Write("Session Expired ! Please Login Again.")
                context.Response.Flush()
                context.Response.SuppressContent = True
                context.Response.End()
            End If
        End Sub

        ''' <summary>Parses the text in exactly the given format; False where it does not fit.</summary>
        Public Function ConvertToDate(ByVal DateText As String, ByRef Value As DateTime, ByVal DateFormat As String) As Boolean
            Return DateTime.TryParseExact(DateText, DateFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, Value)
        End Function

        ''' <summary>
        ''' Appends the time, the message and the exception, if any, to the site's error log, App_Data/ErrorLog.txt.
        ''' The last two strings, which every caller passes empty, are not used.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Unused1 As String, ByVal Unused2 As String)
            ' Response.End, as in CheckSession, ends a request by aborting its thread: that is no failure.
            If TypeOf ex Is System.Threading.ThreadAbortException Then Return
            Dim logFile As String = HttpContext.Current.Server.MapPath("~/App_Data/ErrorLog.txt")
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(logFile))
            System.IO.File.AppendAllText(logFile, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Message & vbCrLf & If(ex Is Nothing, "", ex.ToString & vbCrLf))
        End Sub

        ''' <summary>Registers the script to run when the page loads in the browser. The flag, False at every call, is not used.</summary>
        Public Sub RunScript(ByVal Page As System.Web.UI.Page, ByVal Script As String, ByVal Unused As Boolean)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "RunScript", Script, True)
        End Sub

    End Class

End Namespace
