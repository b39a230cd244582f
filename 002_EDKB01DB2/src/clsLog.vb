''' <summary>
''' The program's journal in BMS, kept through bms.Logging. The constructor touches no database,
''' because Module1 creates this object before the connection strings exist.
''' </summary>
Public Class clsLog
    Private m_Logging As Logging

    Public Sub Startlog(ByVal programId As Integer)
        m_Logging = New Logging(programId, Common.Common.JobType.ScheduleJob)
        m_Logging.Start()
    End Sub

    Public Sub InsertJournale(ByVal message As String)
        m_Logging.Log(message)
    End Sub

    Public Sub StopLog(ByVal programId As Integer)
        m_Logging.Ende()
    End Sub
End Class
