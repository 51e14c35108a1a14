Imports System.Configuration
Imports System.Globalization
Imports System.IO

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Helpers shared by the pages: the session check, date parsing and formatting, the error log
    ''' and start-up scripts.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' Raises an exception when nobody is signed in (the session holds no UserCode), so the
        ''' caller's Catch logs it and answers as for any failure.
        ''' </summary>
        Public Sub CheckSession()
            If String.IsNullOrEmpty(Convert.ToString(HttpContext.Current.Session("UserCode"))) Then
                Throw New InvalidOperationException("Session expired: nobody is signed in.")
            End If
        End Sub

        ''' <summary>
        ''' Parses text exactly in the given format with the invariant culture; False when the text
        ''' does not fit.
        ''' </summary>
        Public Function ConvertToDate(ByVal text As String, ByRef result As DateTime, ByVal format As String) As Boolean
            Return DateTime.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        ''' <summary>
        ''' Appends a time-stamped line with the message and the exception to the error log named by
        ''' the ErrorLogFile setting in web.config.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal unused1 As String, ByVal unused2 As String)
            Dim logFile As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("ErrorLogFile"))
            File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message & " " & Convert.ToString(ex).Replace(Environment.NewLine, " ") & Environment.NewLine)
        End Sub

        ''' <summary>
        ''' Registers the script as a start-up script of the page.
        ''' </summary>
        Public Sub RunScript(ByVal page As System.Web.UI.Page, ByVal script As String, ByVal unused As Boolean)
            page.ClientScript.RegisterStartupScript(page.GetType(), script, script, True)
        End Sub

        ''' <summary>
        ''' The date value written with the format and the invariant culture.
        ''' </summary>
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
