Imports System.IO

''' <summary>
''' Joining this collection gives the class the StandIns instance it shares with LoggingTests and
''' runs the tests of both classes one at a time, so rows that earlier tests left stay in the
''' tables; each test therefore uses udokid values with its own prefix.
''' </summary>
<Collection("stand-ins")>
Public Class EDKB01DB2Tests
    Private ReadOnly m_StandIns As StandIns

    Public Sub New(ByVal standIns As StandIns)
        m_StandIns = standIns
    End Sub

    ''' <summary>
    ''' The table name is joined into the text because it cannot be a parameter. Rows(0) throws when
    ''' no row matches, and SQLite returns the status as a Long, which is why the asserts compare
    ''' with 1L and the like.
    ''' </summary>
    Private Function Status(ByVal table As String, ByVal udokid As String) As Object
        Return m_StandIns.Db2("SELECT status FROM " & table & " WHERE udokid00 = @p0", udokid).Rows(0)(0)
    End Function

    ''' <summary>
    ''' Returns the entries of the journal with the highest JournalId, in entry order. That journal
    ''' is the one from the run just before, because the collection runs one test at a time.
    ''' </summary>
    Private Shared Function LastJournal() As String()
        Return StandIns.Query("BMS", "SELECT EintragDesc FROM JournalEintrag WHERE JournalId = (SELECT MAX(JournalId) FROM Journal) ORDER BY JournalEintragId").
            Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ''' <summary>
    ''' Each WaitFor allows about ten seconds, and the body is awaited only once the header has
    ''' appeared. Both update lines expect the same count and the error count must be 0, so
    ''' SummaryMailed("HOST", 2, 2) means two rows read and two updated on each side.
    ''' </summary>
    Private Function SummaryMailed(ByVal type As String, ByVal read As Integer, ByVal updated As Integer) As Boolean
        Return m_StandIns.WaitFor("MAIL To: edoka@localhost" & vbLf & "Subject: EDKB01 " & type & " - Return 0: Verarbeitung ordnungsgemäss durchgeführt - ") AndAlso
            m_StandIns.WaitFor("EDKB01 " & type & vbLf & vbLf & "Datensätze OnDemand gelesen: " & read & vbLf & "Datensätze Edoka    aktualisiert: " & updated & vbLf & "Datensätze OnDemand aktualisiert: " & updated & vbLf & "Abzahl Fehler: 0")
    End Function

    <Fact>
    Public Sub Host_LoadsRowsSplittingValorAndIsin_SetsDb2Status_JournalsAndMailsSummary()
        ' TH1's valoridr holds the valor number followed by an ISIN, while TH2's holds only a
        ' valor number. The load must give valorennr 1234567 with isinnr CH0012345678 for TH1, and
        ' an empty isinnr for TH2.
        m_StandIns.Db2("INSERT INTO HOST (udokid00, mailingid, Creationdate, valutadate, valoridr, valorid) VALUES " &
            "('TH1', 'TM-1', '2026-11-02', '2026-11-03', '1234567CH0012345678', '1234567'), ('TH2', 'TM-2', '2026-11-04', '2026-11-05', '998877', '998877')")

        m_StandIns.RunProgram("HOST")

        Dim rows = StandIns.Query("EDOKA_HOST", "SELECT loadid, dokumentid, Valutadatum, valutadatum1, valorennr, isinnr FROM HOST_import WHERE loadid IN ('TH1', 'TH2') ORDER BY loadid").Rows
        ' mailingid becomes dokumentid and udokid00 becomes loadid, and both dates turn from
        ' yyyy-mm-dd text into eight digits without separators.
        Assert.Equal({"TH1", "TM-1", "20261102", "20261103", "1234567", "CH0012345678"}, rows(0).ItemArray)
        Assert.Equal({"TH2", "TM-2", "20261104", "20261105", "998877", ""}, rows(1).ItemArray)
        Assert.Equal(1L, Status("HOST", "TH1"))
        Assert.False(IsDBNull(m_StandIns.Db2("SELECT DMMUTA00 FROM HOST WHERE udokid00 = 'TH2'").Rows(0)(0)))
        Dim journal = LastJournal()
        Assert.Equal("Start", journal.First())
        ' The second entry ends in text that differs from run to run, so only its start is
        ' compared.
        Assert.StartsWith("EDKB01: StartHOST: ", journal(1))
        Assert.Equal({"EDKB01: Ende Import HOST Total Datensätze: 2", "Ende"}, journal.Skip(2))
        Assert.False(CBool(StandIns.Query("BMS", "SELECT IsRunning FROM Job WHERE ProgrammId = 4").Rows(0)(0)))
        Assert.True(SummaryMailed("HOST", 2, 2))
    End Sub

    ' TF1 fails its insert (datetime starts in 1753), TF2 its mapping (no Creationdate).
    <Fact>
    Public Sub Host_RowFailingMappingOrInsert_MarkedNotLoaded_LaterRowsStillLoad()
        m_StandIns.Db2("INSERT INTO HOST (udokid00, mailingid, Creationdate, valutadate, dmerst00) VALUES " &
            "('TF1', 'TFM-1', '2026-11-01', '2026-11-01', '0001-01-01'), ('TF2', 'TFM-2', NULL, '2026-11-01', NULL), ('TF3', 'TFM-3', '2026-11-01', '2026-11-01', NULL)")

        m_StandIns.RunProgram("HOST")

        ' Only TF3 arrives, so a failing row does not stop the rows after it. Both failures leave
        ' status 2, while the loaded row gets 1.
        Assert.Equal({"TF3"}, StandIns.Query("EDOKA_HOST", "SELECT loadid FROM HOST_import WHERE loadid LIKE 'TF%'").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal({2L, 2L, 1L}, {"TF1", "TF2", "TF3"}.Select(Function(u) CLng(Status("HOST", u))))
    End Sub

    <Fact>
    Public Sub Zv_StripsNevvgZeros_PadsNrpar_BetragInHundredths_ArchiveDateFromValutaWhereEmptyOr1970()
        m_StandIns.Db2("INSERT INTO ZV (udokid00, nrdoc00, nevvg00, nevvg01, NEVVG02, dmval00, BTBET00, NRPAR00, dmarc00) VALUES " &
            "('TZ1', 'D1', '000123', '0045', '7', '2026-11-01', 12.5, '4711', NULL), " &
            "('TZ2', 'D2', '0', '01', '0067', '2026-11-02', 3.05, ' 123456789 ', '1970-01-01'), " &
            "('TZ3', 'D3', '42', '8', '9', '2026-11-03', 100, '55', '2026-11-20')")

        m_StandIns.RunProgram("ZV")

        Dim rows = StandIns.Query("EDOKA_ZV", "SELECT loadid, nevvg00, nevvg01, NEVVG02, NRPAR00, BTBET00, Betrag, dmval00, dmarc00 FROM ZVBelege_import WHERE loadid LIKE 'TZ%' ORDER BY loadid").Rows
        ' Worked through: nevvg00 000123 becomes 123 and 0 becomes empty. NRPAR00 4711 is
        ' left-padded to nine digits, while ' 123456789 ' is only trimmed. BTBET00 12.5 becomes
        ' the text 1250 and 3.05 becomes 305, while Betrag keeps the amount. A NULL or 1970
        ' archive date takes the valuta date.
        Assert.Equal({"TZ1", "123", "45", "7", "000004711", "1250", 12.5, "01.11.2026", "01.11.2026"}, rows(0).ItemArray)
        Assert.Equal({"TZ2", "", "1", "67", "123456789", "305", 3.05, "02.11.2026", "02.11.2026"}, rows(1).ItemArray)
        Assert.Equal({"TZ3", "42", "8", "9", "000000055", "10000", 100.0}, rows(2).ItemArray.Take(7))
        ' TZ3 keeps its own archive date, which is compared as a DateTime. Take(7) leaves both
        ' date columns out of the row comparison above.
        Assert.Equal(New DateTime(2026, 11, 20), CDate(rows(2)("dmarc00")))
        Assert.Equal(1L, Status("ZV", "TZ3"))
        Assert.True(SummaryMailed("ZV", 3, 3))
    End Sub

    <Fact>
    Public Sub Bl_LoadsRows_RecordsKubeMailOnlyForVipPartner()
        ' Of the two partners, only 4711 is expected to leave a row in edex_bl_hdmail, with the
        ' recipient value asserted below. Both documents still load with bl_status 0.
        m_StandIns.Db2("INSERT INTO BL (udokid00, mailingid, bpkeynrinhab, Creationdate) VALUES ('TB1', 'TBM-1', '4711', '2026-11-01'), ('TB2', 'TBM-2', '5000', '2026-11-02')")

        m_StandIns.RunProgram("BL")

        Dim rows = StandIns.Query("EDEX_BL", "SELECT loadid, dokumentid, partnernr_inhaber, Valutadatum, bl_status FROM EDEX_BL_Hostdokument WHERE loadid LIKE 'TB%' ORDER BY loadid").Rows
        Assert.Equal({"TB1", "TBM-1", "4711", "20261101", 0}, rows(0).ItemArray)
        Assert.Equal({"TB2", "TBM-2", "5000", "20261102", 0}, rows(1).ItemArray)
        Dim mails = StandIns.Query("EDEX_BL", "SELECT empfaenger, dokumentid FROM edex_bl_hdmail WHERE dokumentid LIKE 'TBM%'").Rows
        Assert.Equal({815, "TBM-1"}, Assert.Single(mails).ItemArray)
        Assert.Equal(1L, Status("BL", "TB2"))
        Assert.True(SummaryMailed("BL", 2, 2))
    End Sub

    <Theory, InlineData("HOST"), InlineData("ZV"), InlineData("BL")>
    Public Sub Udokid_WritesUnloadXmlOfPendingRowsAndMarksThem(ByVal type As String)
        m_StandIns.Db2("INSERT INTO " & type & " (udokid00) VALUES (@p0), (@p1)", "TU1" & type, "TU2" & type)

        m_StandIns.RunProgram(type, "UDOKID")

        Dim unload As New DataSet
        ' Single needs exactly one unload file of this type in the shared folder. Its first table
        ' must hold just the two ids inserted here, in this order, so rows that earlier tests left
        ' in the same table must stay out of it.
        unload.ReadXml(Directory.GetFiles(m_StandIns.Folder).Single(Function(f) f.EndsWith("_EDKB01DB2_" & type & "_Unload.xml")))
        Assert.Equal({"TU1" & type, "TU2" & type}, unload.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("udokid00")))
        Assert.Equal(3L, Status(type, "TU1" & type))
        Assert.Equal(3L, Status(type, "TU2" & type))
    End Sub

    <Theory, InlineData("HOST", "EDOKA_HOST", "HOST_import", "dokumentid"), InlineData("ZV", "EDOKA_ZV", "ZVBelege_import", "nrdoc00"), InlineData("BL", "EDEX_BL", "EDEX_BL_Hostdokument", "dokumentid")>
    Public Sub Del_DeletesDocumentOfLoadid_MarksOneNotFound(ByVal type As String, ByVal database As String, ByVal table As String, ByVal documentColumn As String)
        ' Only TD1 gets a document row, under its loadid, and both DB2 rows start at status 5.
        StandIns.Query(database, "INSERT INTO " & table & " (" & documentColumn & ", loadid) VALUES ('TDOC', @p0)", "TD1" & type)
        m_StandIns.Db2("INSERT INTO " & type & " (udokid00, status) VALUES (@p0, 5), (@p1, 5)", "TD1" & type, "TD2" & type)

        m_StandIns.RunProgram(type, "DEL")

        Assert.Empty(StandIns.Query(database, "SELECT * FROM " & table & " WHERE loadid = @p0", "TD1" & type).Rows)
        ' The row whose document was deleted ends at 6, and the row with nothing to delete ends at
        ' 7.
        Assert.Equal(6L, Status(type, "TD1" & type))
        Assert.Equal(7L, Status(type, "TD2" & type))
    End Sub

    ''' <summary>
    ''' ParamArray lets one case pass only an unknown type and the other a known type with an
    ''' unknown mode. In both cases the HOST row must stay at status 0 and out of HOST_import.
    ''' </summary>
    <Theory, InlineData("XX"), InlineData("HOST", "FOO")>
    Public Sub UnknownTypeOrMode_ProcessesNothing(ByVal ParamArray args() As String)
        m_StandIns.Db2("INSERT INTO HOST (udokid00, mailingid, Creationdate, valutadate) VALUES ('TX1', 'TXM', '2026-11-01', '2026-11-01')")
        Try
            m_StandIns.RunProgram(args)

            Assert.Equal(0L, Status("HOST", "TX1"))
            Assert.Empty(StandIns.Query("EDOKA_HOST", "SELECT * FROM HOST_import WHERE loadid = 'TX1'").Rows)
        Finally
            ' The row is removed whatever the outcome, so it does not remain in the shared HOST
            ' table for later tests, whose counts cover only their own rows.
            m_StandIns.Db2("DELETE FROM HOST WHERE udokid00 = 'TX1'")
        End Try
    End Sub
End Class
