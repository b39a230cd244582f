Imports System.IO
Imports bms.Common

''' <summary>
''' Shares the StandIns instance with EDKB01DB2Tests, so the BMS database and the captured mail
''' output still hold what earlier tests left.
''' </summary>
<Collection("stand-ins")>
Public Class LoggingTests
    ''' <summary>
    ''' Shared, so the count survives the new class instance that xUnit creates for each test. The
    ''' first NewJob returns 101, and no two tests get the same program id.
    ''' </summary>
    Private Shared m_LastProgramId As Integer = 100
    Private ReadOnly m_StandIns As StandIns

    Public Sub New(ByVal standIns As StandIns)
        m_StandIns = standIns
    End Sub

    ' A job of its own for each test: a new program, scheduled every 90 minutes.
    Private Shared Function NewJob(ByVal nachLetzterAusfuerung As Boolean) As Integer
        m_LastProgramId += 1
        ' Intervall 90 is the number of minutes that the Ende test expects to be added to
        ' LastRunEnde when nachLetzterAusfuerung is True.
        StandIns.Query("BMS", "INSERT INTO Job (ProgrammId, NachLetzterAusfuerung, Intervall) VALUES (@p0, @p1, 90)", m_LastProgramId, nachLetzterAusfuerung)
        Return m_LastProgramId
    End Function

    Private Shared Function Job(ByVal programId As Integer) As DataRow
        Return StandIns.Query("BMS", "SELECT * FROM Job WHERE ProgrammId = @p0", programId).Rows(0)
    End Function

    ''' <summary>
    ''' Joins each entry's text and type id with '|', such as 'Start|1', over every journal of the
    ''' program's job, in entry order.
    ''' </summary>
    Private Shared Function Entries(ByVal programId As Integer) As String()
        Return StandIns.Query("BMS", "SELECT e.EintragDesc, e.JournalEintragTypId FROM JournalEintrag e JOIN Journal j ON j.JournalId = e.JournalId JOIN Job ON Job.JobId = j.JobId WHERE Job.ProgrammId = @p0 ORDER BY e.JournalEintragId", programId).
            Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)) & "|" & CStr(r(1))).ToArray()
    End Function

    <Fact>
    Public Sub New_CreatesJournalAndStoresLastRunStart()
        Dim programId = NewJob(False)
        ' Taken a second early, leaving a margin for how precisely LastRunStart is stored.
        Dim before = Now.AddSeconds(-1)

        Dim log As New bms.Logging(programId, Common.JobType.ScheduleJob)

        Assert.True(CDate(Job(programId)("LastRunStart")) >= before)
        Assert.Single(StandIns.Query("BMS", "SELECT JournalId FROM Journal WHERE JobId = @p0 AND JobTypId = 1", Job(programId)("JobId")).Rows)
    End Sub

    <Fact>
    Public Sub New_ForProgramWithoutJob_WritesFailureAndStillReturns()
        Dim errors As New StringWriter
        Dim previous = Console.Error
        ' Console.Error is redirected to capture what the constructor reports. It is restored in
        ' Finally, so later tests write to the real stream even if the constructor throws.
        Console.SetError(errors)
        Try
            Dim log As New bms.Logging(999, Common.JobType.ScheduleJob)
        Finally
            Console.SetError(previous)
        End Try

        Assert.Contains("Error: ", errors.ToString())
        Assert.Contains("Meldung: Neues Journal konnte nicht erzeugt werden", errors.ToString())
    End Sub

    <Fact>
    Public Sub Log_StoresEntriesWithTypeId_AndMailsFehlerToEachRecipient()
        Dim programId = NewJob(False)
        StandIns.Query("BMS", "INSERT INTO Notification (ProgrammId, Email) VALUES (@p0, 'a@localhost'), (@p0, 'b@localhost')", programId)
        Dim log As New bms.Logging(programId, Common.JobType.ScheduleJob)

        ' The program id in each text keeps these checks from matching output that earlier tests
        ' left in the shared buffer.
        log.Log("gelesen " & programId)
        log.Log("kaputt " & programId, Common.JournalEntryType.Fehler)

        Assert.Equal({"gelesen " & programId & "|1", "kaputt " & programId & "|2"}, Entries(programId))
        For Each recipient In {"a@localhost", "b@localhost"}
            Assert.True(m_StandIns.WaitFor("MAIL To: " & recipient & vbLf & "Subject: BMS Fehler: Programm " & programId & ", Job " & Job(programId)("JobId") & " (ScheduleJob)" & vbLf & "kaputt " & programId), recipient)
        Next
        ' Printed checks once, without waiting. By now the waits above have given the mails time
        ' to arrive, so a mail for the plain entry would already show here.
        Assert.False(m_StandIns.Printed("gelesen " & programId & vbLf & "END MAIL"))
    End Sub

    <Fact>
    Public Sub Start_SetsRunningFlagAndStoresStartEntry()
        Dim programId = NewJob(False)
        Dim log As New bms.Logging(programId, Common.JobType.ScheduleJob)

        log.Start()

        Assert.True(CBool(Job(programId)("IsRunning")))
        Assert.Equal({"Start|1"}, Entries(programId))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Ende_ClearsRunningFlagAndStoresEnd_NextExecutionOnlyWhereCountedFromLastRun(ByVal nachLetzterAusfuerung As Boolean)
        Dim programId = NewJob(nachLetzterAusfuerung)
        Dim log As New bms.Logging(programId, Common.JobType.ScheduleJob)
        log.Start()

        log.Ende()

        Dim row = Job(programId)
        Assert.False(CBool(row("IsRunning")))
        If nachLetzterAusfuerung Then
            ' When counted from the last run, the next execution is LastRunEnde plus the 90-minute
            ' Intervall. Otherwise NextExecDateTime stays NULL, while LastRunEnde is still
            ' written.
            Assert.Equal(CDate(row("LastRunEnde")).AddMinutes(90), CDate(row("NextExecDateTime")))
        Else
            Assert.False(IsDBNull(row("LastRunEnde")))
            Assert.True(IsDBNull(row("NextExecDateTime")))
        End If
        Assert.Equal({"Start|1", "Ende|1"}, Entries(programId))
    End Sub
End Class
