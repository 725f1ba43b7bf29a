Imports System.Globalization
Imports System.IO
Imports System.Web

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>General helpers that the pages share: session check, dates and the error log.</summary>
    Public Class GenFunction

        ''' <summary>Fails when the request carries no session state at all; an empty UserCode is the page's to answer.</summary>
        Public Sub CheckSession()
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then
                Throw New HttpException(401, "No session state for this request.")
            End If
        End Sub

        ''' <summary>Parses sDate exactly in sFormat; False when it can't.</summary>
        Public Function ConvertToDate(ByVal sDate As String, ByRef dDate As Date, ByVal sFormat As String) As Boolean
            Return Date.TryParseExact(sDate, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate)
        End Function

        Public Function GetDateString(ByVal dDate As Date, ByVal sFormat As String) As String
            Return dDate.ToString(sFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Appends a line with the time, the message and the exception to Log/ErrorLog.txt under the site's folder.</summary>
        Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sUser As String, ByVal sPageName As String)
            Dim sFolder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "Log")
            Directory.CreateDirectory(sFolder)
            File.AppendAllText(Path.Combine(sFolder, "ErrorLog.txt"),
                               Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & sUser & " " & sPageName & " " & sMessage & " " & If(ex Is Nothing, "", ex.ToString()) & Environment.NewLine)
        End Sub

    End Class

End Namespace
