Imports System.Globalization
Imports System.IO
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' The page's shared helpers: the session check, date text, client scripts and the error log.
    ''' </summary>
    Public Class GenFunction

        Private Shared ReadOnly LogLock As New Object

        ''' <summary>
        ''' Refuses a request whose session has no signed-in user: it is sent to the site root and
        ''' the response ends, so no report code runs.
        ''' </summary>
        Public Sub CheckCRMSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session Is Nothing OrElse Convert.ToString(context.Session("UserName")).Trim.Length = 0 Then
                context.Response.Redirect("~/", True)
            End If
        End Sub

        ''' <summary>
        ''' Formats a date with the given format, for example "dd/MM/yyyy".
        ''' </summary>
        Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reads text written in exactly the given format, the one GetDateString writes. Returns
        ''' False, and result Date.MinValue, when the text does not fit.
        ''' </summary>
        Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
            Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        ''' <summary>
        ''' Registers a startup script on the page. Each call registers its own script.
        ''' </summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, Optional ByVal addScriptTags As Boolean = True)
            page.ClientScript.RegisterStartupScript(page.GetType(), Guid.NewGuid().ToString(), script, addScriptTags)
        End Sub

        ''' <summary>
        ''' Appends the message and the exception to the site's log file, App_Data/ErrorLog.txt.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, Optional ByVal detail1 As String = "", Optional ByVal detail2 As String = "")
            Dim entry As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message
            If detail1 <> "" Then entry &= " " & detail1
            If detail2 <> "" Then entry &= " " & detail2
            If ex IsNot Nothing Then entry &= Environment.NewLine & ex.ToString()
            Dim folder As String = HttpRuntime.AppDomainAppPath & "App_Data"
            SyncLock LogLock
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), entry & Environment.NewLine)
            End SyncLock
        End Sub

    End Class

End Namespace
