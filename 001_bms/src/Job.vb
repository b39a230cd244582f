Imports System.Data.SqlClient

Namespace DataAccess
''' <summary>
''' Reads and writes the job of a scheduled program in the BMS database. The current time is
''' passed in as a parameter, so the statements need no server-side date functions.
''' </summary>
Public Class Job

    ''' <summary>
    ''' Any LastRun value other than Start, Ende included, writes the LastRunEnde column.
    ''' </summary>
    Public Shared Sub SetJobLastRun(ByVal dsn As String, ByVal jobId As Integer, ByVal lastRun As Common.Common.LastRun)
        Dim column As String = If(lastRun = Common.Common.LastRun.Start, "LastRunStart", "LastRunEnde")
        ' The time is the local clock of the machine running the batch, and a jobId that matches
        ' no row changes nothing and raises no error.
        Execute(dsn, "UPDATE Job SET " & column & " = @Zeit WHERE JobId = @JobId", New SqlParameter("@Zeit", System.DateTime.Now), New SqlParameter("@JobId", jobId))
    End Sub

    Public Shared Sub SetIsRunning(ByVal dsn As String, ByVal programmId As Integer, ByVal isRunning As Boolean)
        ' Keyed by ProgrammId rather than JobId, so every Job row of the program gets the same
        ' flag.
        Execute(dsn, "UPDATE Job SET IsRunning = @IsRunning WHERE ProgrammId = @ProgrammId", New SqlParameter("@IsRunning", isRunning), New SqlParameter("@ProgrammId", programmId))
    End Sub

    ''' <summary>
    ''' The next execution time is the end of the last run plus the job's interval in minutes.
    ''' </summary>
    Public Shared Sub SetNextExecDateTime(ByVal dsn As String, ByVal jobId As Integer)
        Dim dtsJob As New DataSet
        Dim dtrJob As DataRow

        Fill(dsn, "SELECT Intervall, LastRunEnde FROM Job WHERE JobId = @JobId", dtsJob, New SqlParameter("@JobId", jobId))
        ' This needs a Job row with this id and a non-null LastRunEnde, so SetJobLastRun with Ende
        ' must run first; otherwise Rows(0) or CDate throws. For example, a LastRunEnde of 10:00
        ' and an Intervall of 30 give 10:30.
        dtrJob = dtsJob.Tables(0).Rows(0)
        Execute(dsn, "UPDATE Job SET NextExecDateTime = @Naechste WHERE JobId = @JobId", New SqlParameter("@Naechste", CDate(dtrJob("LastRunEnde")).AddMinutes(CInt(dtrJob("Intervall")))), New SqlParameter("@JobId", jobId))
    End Sub

    Public Shared Sub GetNotifications(ByVal common As Common.Common, ByVal programmId As Integer, ByVal dtsNotification As DataSet)
        ' The addresses are added to the first table of the caller's DataSet, which
        ' SendNotification then reads.
        Fill(common.DSN, "SELECT Email FROM Notification WHERE ProgrammId = @ProgrammId", dtsNotification, New SqlParameter("@ProgrammId", programmId))
    End Sub

    Public Shared Sub SendNotification(ByVal common As Common.Common, ByVal programmId As Integer, ByVal dtsNotification As DataSet, ByVal message As String, ByVal jobId As Integer, ByVal jobType As Common.Common.JobType)
        ' This sends one mail per recipient row, so GetNotifications must have filled the DataSet
        ' first. If a send throws, the remaining recipients get nothing.
        For Each dtrEmpfaenger As DataRow In dtsNotification.Tables(0).Rows
            ' Program 5, job 7 and ScheduleJob give the subject "BMS Fehler: Programm 5, Job 7
            ' (ScheduleJob)".
            common.SendMail(CStr(dtrEmpfaenger("Email")), "BMS Fehler: Programm " & programmId.ToString() & ", Job " & jobId.ToString() & " (" & jobType.ToString() & ")", message)
        Next
    End Sub

    Private Shared Sub Execute(ByVal dsn As String, ByVal sql As String, ByVal ParamArray parameters() As SqlParameter)
        ' Each call opens and disposes its own connection, so successive calls share no
        ' transaction.
        Using sqlConnection As New SqlConnection(dsn), sqlCmd As New SqlCommand(sql, sqlConnection)
            sqlCmd.Parameters.AddRange(parameters)
            sqlConnection.Open()
            sqlCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Fill(ByVal dsn As String, ByVal sql As String, ByVal dtsResult As DataSet, ByVal ParamArray parameters() As SqlParameter)
        ' The adapter opens and closes the connection itself, and Fill adds the rows to the
        ' DataSet's first table, which it creates under the name Table.
        Using sqlDap As New SqlDataAdapter(sql, dsn)
            sqlDap.SelectCommand.Parameters.AddRange(parameters)
            sqlDap.Fill(dtsResult)
        End Using
    End Sub

End Class
End Namespace
