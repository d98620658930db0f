Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Functions every report of the page shares: the session check, the hospital header, start-up
    ''' scripts, dates and the error log.
    ''' </summary>
    Public Class GenFunction
        Private Shared ReadOnly LogLock As New Object
        ''' <summary>
        ''' Sends a request with no signed-in user to the sign-in page (the LoginPage setting) with
        ''' the address to come back to, and ends the request there.
        ''' </summary>
        Public Sub CheckSession()
            Dim ctx As HttpContext = HttpContext.Current
            If Convert.ToString(ctx.Session("UserName")) = "" Then
                ctx.Response.Redirect(VirtualPathUtility.ToAbsolute(ConfigurationManager.AppSettings("LoginPage")) & "?ReturnUrl=" & HttpUtility.UrlEncode(ctx.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>
        ''' Fills [Hospital Name] and [HospitalAddress] of a template from the hospital table; an
        ''' empty hospital code means the default hospital.
        ''' </summary>
        Public Function HospitalInformation(ByRef html As String, Optional ByVal hospitalCode As String = "") As Boolean
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT HO_NAME, HO_ADDRESS FROM HOSPITAL WHERE HO_CODE = @p0 OR (@p0 = '' AND HO_DEFAULT = 'Y') ORDER BY HO_CODE LIMIT 1", If(hospitalCode, ""))
            If dt.Rows.Count = 0 Then Return False
            html = html.Replace("[Hospital Name]", HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(0)("HO_NAME"))))
            html = html.Replace("[HospitalAddress]", HttpUtility.HtmlEncode(Convert.ToString(dt.Rows(0)("HO_ADDRESS"))))
            Return True
        End Function

        ''' <summary>Registers a start-up script; every call gets a key of its own, so all of them run.</summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal addScriptTags As Boolean)
            page.ClientScript.RegisterStartupScript(page.GetType(), Guid.NewGuid().ToString(), script, addScriptTags)
        End Sub

        ''' <summary>Parses text in exactly the given format; on failure the target keeps its value.</summary>
        Public Function ConvertToDate(ByVal value As String, ByRef result As Date, ByVal format As String) As Boolean
            Dim parsed As Date
            If Not Date.TryParseExact(value, format, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return False
            result = parsed
            Return True
        End Function

        ''' <summary>Formats a date with the invariant culture; "" for Nothing or DBNull.</summary>
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Appends the message and the exception to the day's log file in the LogFolder setting.</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, Optional ByVal source As String = "", Optional ByVal extra As String = "")
            Dim folder As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFolder"))
            Directory.CreateDirectory(folder)
            SyncLock LogLock
                File.AppendAllText(Path.Combine(folder, "Log" & Now.ToString("yyyyMMdd") & ".txt"), Now.ToString("s") & " " & message & " " & source & " " & extra & Environment.NewLine & Convert.ToString(ex) & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
