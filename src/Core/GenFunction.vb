Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>General helpers that the pages share: session check, error log, start-up scripts and dates.</summary>
    Public Class GenFunction

        ''' <summary>Sends a request with no signed-in user to the sign-in page (forms loginUrl in Web.config).</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session Is Nothing OrElse Len(context.Session("UserCode")) = 0 OrElse context.Session("HoCode") Is Nothing Then
                context.Response.Redirect(FormsAuthentication.LoginUrl & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>Appends one line to the application's log file, App_Data/error.log.</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal detail As String, ByVal extra As String)
            Dim folder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "error.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " | " & message & " | " & detail & " | " & extra & Environment.NewLine)
        End Sub

        ''' <summary>Registers a start-up script; every call of a request gets its own key, so all of them run.</summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
            ScriptManager.RegisterStartupScript(page, page.GetType(), "RunScript" & Guid.NewGuid().ToString("N"), script, addScriptTags)
        End Sub

        Public Function GetDateString(ByVal value As DateTime, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>False when the text does not fit the format.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef value As DateTime, ByVal format As String) As Boolean
            Return DateTime.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
        End Function
    End Class
End Namespace
