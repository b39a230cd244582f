' Keeps a journal of one program run in SQL Server through stored procedures. The constructor
' creates a journal row and reads back the journal id, the job id and two flags, which later calls
' reuse. Start marks the program as running and writes a "Start" entry. Log writes entries, and
' for Fehler entries it also sends notifications. Ende clears the running flag, records the end of
' the run, may schedule the next execution and writes "Ende". A single connection field is opened
' and closed around each database step, so calls must not overlap, and the public methods pass
' their failures to the event log.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient

<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class Logging
    ''' <summary>
    ''' Set from the row that CreateJournal returns. It stays 0 if the constructor fails before
    ''' reading that row, and every journal entry is written under this id.
    ''' </summary>
    Private m_JournalId As Integer
    Private m_JobId As Integer
    Private m_ProgrammId As Integer

    Private m_DbConnection As SqlConnection
    Private m_Common As Common.Common
    Private m_JobTyp As Common.Common.JobType

    ''' <summary>
    ''' Read from the CreateJournal row. When it is True, Ende also calls SetNextExecDateTime for
    ''' the job.
    ''' </summary>
    Private m_IsNachLetzterAusfuerung As Boolean
    Private m_RunJob As Boolean

    Public Sub New(ByVal programId As Integer, ByVal jobType As Common.Common.JobType)
        Dim sqlCmdGetJournal As SqlCommand
        Dim sqlDapGetJournal As SqlDataAdapter
        Dim dtsGetJournal As DataSet
        Try
            sqlCmdGetJournal = New SqlCommand
            sqlDapGetJournal = New SqlDataAdapter
            dtsGetJournal = New DataSet

            m_ProgrammId = programId
            m_JobTyp = jobType
            m_Common = New Common.Common
            m_DbConnection = New SqlConnection(m_Common.DSN)
            m_DbConnection.Open()
            sqlCmdGetJournal.CommandType = CommandType.StoredProcedure
            sqlCmdGetJournal.Connection = m_DbConnection
            sqlCmdGetJournal.CommandText = "CreateJournal"
            sqlCmdGetJournal.Parameters.Add(New SqlParameter("@ProgrammId", m_ProgrammId))
            sqlCmdGetJournal.Parameters.Add(New SqlParameter("@JobTypId", jobType))
            sqlDapGetJournal.SelectCommand = sqlCmdGetJournal
            sqlDapGetJournal.Fill(dtsGetJournal)
            ' A missing result table and an empty one both mean no journal was created. Either
            ' case throws into the Catch below, so the object keeps zero ids.
            If dtsGetJournal.Tables.Count > 0 Then
                If dtsGetJournal.Tables(0).Rows.Count > 0 Then
                    m_JournalId = CInt(dtsGetJournal.Tables(0).Rows(0)("JournalId"))
                    m_JobId = CInt(dtsGetJournal.Tables(0).Rows(0)("JobId"))
                    m_IsNachLetzterAusfuerung = CBool(dtsGetJournal.Tables(0).Rows(0)("NachLetzterAusfuerung"))
                    m_RunJob = CBool(dtsGetJournal.Tables(0).Rows(0)("RunJob"))
                Else
                    Throw New Exception("Neues Journal konnte nicht erzeugt werden oder zugehöriger Job wurde nicht gefunden")
                End If
            Else
                Throw New Exception("Neues Journal konnte nicht erzeugt werden oder zugehöriger Job wurde nicht gefunden")
            End If

            ' SetJobLastRun auf 1
            If jobType = Common.Common.JobType.ScheduleJob Then
                DataAccess.Job.SetJobLastRun(m_Common.DSN, m_JobId, Common.Common.LastRun.Start)
                Me.m_Common.Log("EDKB10 Library", "DLL Library setted LastRunStart to " & System.DateTime.Now.ToString("G") & " for JobId " & m_JobId.ToString())
            End If
            ' The connection is closed here because each later database step opens the same
            ' connection itself.
            m_DbConnection.Close()
        Catch ex As Exception
            ' The connection is Nothing only if the failure came before it was created, so the
            ' check avoids calling Close on a missing object.
            If (Not m_DbConnection Is Nothing) AndAlso (m_DbConnection.State = ConnectionState.Open) Then
                m_DbConnection.Close()
            End If
            Me.WriteEventLog(ex.Source, ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The entry is written first, and a failed write jumps to the Catch, so no notifications are
    ''' sent for it. For a Fehler entry, the notification rows for the program are then loaded and
    ''' sent with the message, the job id and the job type.
    ''' </summary>
    Overloads Public Sub Log(ByVal message As String, ByVal journalEintragTyp As Common.Common.JournalEntryType)
        Dim dtsNotification As DataSet
        Try
            WriteJournalEntry(message, journalEintragTyp)
            If journalEintragTyp = Common.Common.JournalEntryType.Fehler Then
                dtsNotification = New DataSet
                DataAccess.Job.GetNotifications(m_Common, m_ProgrammId, dtsNotification)
                DataAccess.Job.SendNotification(m_Common, m_ProgrammId, dtsNotification, message, m_JobId, m_JobTyp)
            End If
        Catch ex As Exception
            WriteEventLog(ex.Source, ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Overloads Public Sub Log(ByVal message As String)
        Try
            Log(message, Common.Common.JournalEntryType.Standard)
        Catch ex As Exception
            WriteEventLog(ex.Source, ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub Start()
        Try
            DataAccess.Job.SetIsRunning(m_Common.DSN, m_ProgrammId, True)
            WriteJournalEntry("Start", Common.Common.JournalEntryType.Standard)
        Catch ex As Exception
            ' The running flag is reset when the Start entry cannot be written, so the program is
            ' not left marked as running.
            DataAccess.Job.SetIsRunning(m_Common.DSN, m_ProgrammId, False)
            WriteEventLog(ex.Source, ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub Ende()
        Try
            DataAccess.Job.SetIsRunning(m_Common.DSN, m_ProgrammId, False)
            DataAccess.Job.SetJobLastRun(m_Common.DSN, m_JobId, Common.Common.LastRun.Ende)
            ' With the flag True, the next execution time is set right after the end of the run is
            ' recorded. With False, the schedule is left unchanged.
            If m_IsNachLetzterAusfuerung = True Then
                DataAccess.Job.SetNextExecDateTime(m_Common.DSN, m_JobId)
            End If
            WriteJournalEntry("Ende", Common.Common.JournalEntryType.Standard)
        Catch ex As Exception
            WriteEventLog(ex.Source, ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub WriteEventLog(ByVal source As String, ByVal errorMessage As String, ByVal eventLogType As EventLogEntryType)
        m_Common.Log(source, "Quelle: " & source & System.Environment.NewLine & "Meldung: " & errorMessage, eventLogType)
    End Sub

    ''' <summary>
    ''' Opens the shared connection, runs CreateJournalEntry with the journal id, the text and the
    ''' numeric entry type, then closes the connection. The connection must be closed on entry,
    ''' because opening one that is already open throws. On error, an open connection is closed and
    ''' the exception is rethrown so the public caller can log it.
    ''' </summary>
    Private Sub WriteJournalEntry(ByVal message As String, ByVal journalEntryType As Common.Common.JournalEntryType)
        Dim sqlCmdJournalEintrag As SqlCommand

        Try
            sqlCmdJournalEintrag = New SqlCommand
            m_DbConnection.Open()
            sqlCmdJournalEintrag.CommandType = CommandType.StoredProcedure
            sqlCmdJournalEintrag.Connection = m_DbConnection
            sqlCmdJournalEintrag.CommandText = "CreateJournalEntry"
            sqlCmdJournalEintrag.Parameters.Add(New SqlParameter("@JournalId", m_JournalId))
            sqlCmdJournalEintrag.Parameters.Add(New SqlParameter("@EintragDesc", message))
            sqlCmdJournalEintrag.Parameters.Add(New SqlParameter("@JournalEintragTypId", CInt(journalEntryType)))
            sqlCmdJournalEintrag.ExecuteNonQuery()
            m_DbConnection.Close()
        Catch
            If (m_DbConnection.State = ConnectionState.Open) Then
                m_DbConnection.Close()
            End If
            Throw
        End Try
    End Sub

End Class
