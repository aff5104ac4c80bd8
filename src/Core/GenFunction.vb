Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Date helpers and the application's log file.</summary>
    Public Class GenFunction

        Private Shared ReadOnly LogLock As New Object

        ''' <summary>The date written in the given .NET format.</summary>
        Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads text written in the given format; returns False when it does not fit.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String) As Boolean
            Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
        End Function

        ''' <summary>
        ''' Appends the message, the user and form when given, and the exception to the log file
        ''' named by the setting "LogFile" (relative to the application's folder).
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal userName As String, ByVal formName As String)
            Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("LogFile"))
            Dim text As String = Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message
            If userName <> "" Then text = text & " User : " & userName
            If formName <> "" Then text = text & " Form : " & formName
            If ex IsNot Nothing Then text = text & Environment.NewLine & ex.ToString()
            SyncLock LogLock
                Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
                File.AppendAllText(path, text & Environment.NewLine)
            End SyncLock
        End Sub

    End Class

End Namespace
