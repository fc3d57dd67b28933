Imports System.Globalization
Imports System.IO

Namespace Cylaza.Mediware.CAS.Core

    Public Class GenFunction

        ' Parses strDate in exactly strFormat; says whether it could.
        Public Function ConvertToDate(ByVal strDate As String, ByRef dtmDate As Date, ByVal strFormat As String) As Boolean
            Return Date.TryParseExact(strDate, strFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtmDate)
        End Function

        Public Function GetDateString(ByVal dtmDate As Date, ByVal strFormat As String) As String
            Return dtmDate.ToString(strFormat, CultureInfo.InvariantCulture)
        End Function

        ' Appends the message and the exception to the log file that Web.config names (appSettings LogFile).
        Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, ByVal strUserCode As String, ByVal strModule As String)
            Dim strPath = Hosting.HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(strPath))
            File.AppendAllText(strPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3}{4}{5}{4}", Now, strUserCode, strModule, strMessage, Environment.NewLine, ex))
        End Sub

    End Class

End Namespace
