Imports System.Configuration

Namespace Common
''' <summary>
''' Settings and services shared by the batch programs: the BMS connection string, logging and
''' mail. The values come from the appSettings of the running program's configuration file.
''' </summary>
Public Class Common

    ' The values are the ids that the BMS tables store.
    Public Enum JobType
        ScheduleJob = 1
    End Enum

    Public Enum LastRun
        Start = 1
        Ende = 2
    End Enum

    Public Enum JournalEntryType
        Standard = 1
        Fehler = 2
    End Enum

    Public ReadOnly Property DSN() As String
        Get
            Return ConfigurationManager.AppSettings("DSN")
        End Get
    End Property

    Public Sub Log(ByVal source As String, ByVal message As String)
        Log(source, message, EventLogEntryType.Information)
    End Sub

    ' There is no Windows event log here, so the entry goes to standard error.
    Public Sub Log(ByVal source As String, ByVal message As String, ByVal type As EventLogEntryType)
        Console.Error.WriteLine(type.ToString() & ": " & source & ": " & message)
    End Sub

    Public Sub SendMail(ByVal [to] As String, ByVal subject As String, ByVal body As String)
        Dim smtp As New System.Net.Mail.SmtpClient(ConfigurationManager.AppSettings("SmtpServer"), CInt(ConfigurationManager.AppSettings("SmtpPort")))
        Try
            smtp.Send(ConfigurationManager.AppSettings("MailFrom"), [to], subject, body)
        Finally
            smtp.Dispose()
        End Try
    End Sub

End Class
End Namespace
