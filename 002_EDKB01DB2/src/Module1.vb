' Imports document records from DB2 over ODBC into SQL Server and writes a status back to DB2 for
' each record. The first command-line argument picks one of three record types: HOST, ZV or BL.
' Main checks the arguments and both connections, then runs one routine: the import loop, a
' load-id mode (second argument UDOKID) that saves each batch as XML and runs a per-batch status
' statement, or a delete mode (DEL) that removes matching SQL rows. Each routine works in batches,
' with Get_ODBC refilling the shared IData table until it comes back empty. Every SQL and DB2
' statement comes from application settings, with &NAME& placeholders replaced by row values, and
' the module-level counters and ErrCnt decide at the end between a failure log and the success
' mail.
Imports System.Data.SqlClient
Imports System.Environment
Imports System.Data.Odbc
Imports System.IO

Module Module1


    ''' <summary>
    ''' Set by Check_Dokumentid and Check_Dokumentid_del from the second column of the first lookup
    ''' row, and substituted for &amp;PK&amp; in Update_dokument and Delete_Dokument.
    ''' </summary>
    Public PK As Integer
    ''' <summary>
    ''' Set from the first column of the same lookup row; Delete_Dokument substitutes it for
    ''' &amp;DOKID&amp;, so a lookup must succeed before each delete.
    ''' </summary>
    Public Dokumentid As String

    ''' <summary>
    ''' Created at the start of Main. CheckArg and CheckDB call Log and then ende on failure, so it
    ''' must exist before either of them runs.
    ''' </summary>
    Public m_log As log
    ''' <summary>
    ''' The Host, ZV and BL strings are assigned to sqlconn according to Verarbeitungstyp, and the
    ''' DB2 string is assigned to odbcconn. All of them must be filled before CheckDB opens the
    ''' connections.
    ''' </summary>
    Public sConnectionString_Host As String
    Public sConnectionString_journale As String
    Public sConnectionString_ZV As String
    Public sConnectionstring_BL As String
    Public sConnectionstring_DB2 As String
    ''' <summary>
    ''' Holds args(1) once CheckArg accepts it as HOST, ZV or BL; every Select Case in the module
    ''' branches on it.
    ''' </summary>
    Private Verarbeitungstyp As String
    ''' <summary>
    ''' The current DB2 batch. Get_ODBC clears its rows and fills it again, and each processing loop
    ''' ends when a refill leaves it empty.
    ''' </summary>
    Private IData As New DataTable
    ''' <summary>
    ''' The SQL Server side. Get_SQLDB gives it its schema, the Mapping routines add rows, and
    ''' Insert_rec sends them; the Check_Dokumentid functions also reuse it as a lookup buffer.
    ''' </summary>
    Private Odata As New DataTable
    Public Input_Anzahl As Integer = 20
    ''' <summary>
    ''' Mode flags set by CheckArg from args(2); when both stay False, Main runs the normal import.
    ''' </summary>
    Private Update_Loadid As Boolean = False
    Private Delete_data As Boolean = False

    ''' <summary>
    ''' Opened only in the UDOKID branch of Main; Update_dokument writes its generated statements
    ''' here.
    ''' </summary>
    Private uwr As StreamWriter

    ''' <summary>
    ''' Journal that records the start message, errors caught in Main, and the final total.
    ''' </summary>
    Dim journale As New clsLog
    Public conn_host As New edokadb.clsConnectionProvider
    Public conn_journale As New edokadb.clsConnectionProvider
    Public conn_zv As New edokadb.clsConnectionProvider
    Public conn_bl As New edokadb.clsConnectionProvider
    ''' <summary>
    ''' Element 0 is the executable path, element 1 the record type, and element 2 the optional mode
    ''' UDOKID or DEL.
    ''' </summary>
    Dim args As String() = Environment.GetCommandLineArgs
    Dim HostData As New DataTable
    Dim zvdata As New edokadb.clsZVBelege_import
    Dim uvmdata As New edokadb.clsUvm_import
    Dim bldata As New edokadb.clsEDEX_BL_Hostdokument

    Dim db_conn As New EDOKA.DB_Connection
    Dim odbcconn As New OdbcConnection
    Dim sqlconn As New SqlConnection
    Dim Journaleconn As New SqlConnection
    ''' <summary>
    ''' zz counts rows since the last flush and moves into ZZTotal every 5000 rows. After 12,345
    ''' rows, ZZTotal is 10000 and zz is 2345 until the final addition makes the total 12345.
    ''' </summary>
    Dim zz As Integer = 0
    Dim ZZTotal As Integer = 0
    Dim MsgText As String = ""
    ''' <summary>
    ''' Any value above zero makes Main log a failed run and skip the success mail.
    ''' </summary>
    Dim ErrCnt As Integer = 0
    Dim Debuglog As Boolean = False
    ''' <summary>
    ''' zzread counts DB2 rows read, zzupdate counts SQL inserts or deletes, and zzupdateodbc counts
    ''' DB2 status writes; all three appear in the mail body.
    ''' </summary>
    Dim zzread As Integer = 0
    Dim zzupdate As Integer = 0
    Dim zzupdateodbc As Integer = 0
    ''' <summary>
    ''' Writes to the console only when the Debug setting is on.
    ''' </summary>
    Private Sub Debugprint(ByVal s As String)
        If Debuglog = True Then Console.WriteLine(s)
    End Sub
    ''' <summary>
    ''' Appends one line per call, prefixed with "Fehler:" and the time; FileMode.Append creates the
    ''' file if it does not exist. Exceptions are swallowed, so a failing log write never interrupts
    ''' processing.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)
        Try

            Dim myFile As New System.IO.FileStream(sPfad, System.IO.FileMode.Append)
            Dim wr As New System.IO.StreamWriter(myFile)
            wr.WriteLine("Fehler: " & Now() & ": Fehlertext:" & stext)
            ' Closing the StreamWriter also closes the FileStream underneath it.
            wr.Close()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the entry assembly's folder with a trailing backslash, so callers can append a file
    ''' name directly.
    ''' </summary>
    Public Function ApplicationPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"
    End Function


    ''' <summary>
    ''' Validates the arguments and sets Verarbeitungstyp and the mode flags, returning False after
    ''' logging when an argument is invalid.
    ''' </summary>
    Private Function CheckArg() As Boolean

        Try
            ' The flags are reset first so that a rejected call leaves them False.
            Update_Loadid = False
            Delete_data = False

            ' With no type argument, args(1) throws IndexOutOfRangeException, and the Catch logs
            ' and returns False.
            If IsNothing(args(1)) = True Then
                m_log.Log("", 3)
                m_log.ende()

            End If

            Select Case args(1)
                Case "BL", "HOST", "ZV"
                Case Else
                    m_log.Log("", 3)
                    m_log.ende()
                    Return False
            End Select

            Verarbeitungstyp = args(1)

            ' Only one mode can be chosen, because args(2) is a single value; any value other than
            ' UDOKID or DEL is rejected.
            If args.Count > 2 Then

                Select Case args(2)
                    Case "UDOKID"
                        Update_Loadid = True
                    Case "DEL"
                        Delete_data = True
                    Case Else
                        m_log.Log("", 3)
                        m_log.ende()
                        Return False
                End Select
            End If
            Return True
        Catch ex As Exception
            m_log.Log("", 3)
            m_log.ende()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs the whole job. The journal is started, arguments and connections are checked, exactly
    ''' one processing branch runs (at most one flag can be set), and the final result is reported.
    ''' </summary>
    Sub Main()

#If Not TestZV Then
        journale.Startlog(4)
        ' The length check keeps the start message from throwing when no argument was given.
        MsgText = "EDKB01: Start" & If(args.Length > 1, args(1), "") & ": " & Now.ToString
        journale.InsertJournale(MsgText)

        Try
            ' If the log object cannot be created, the error goes to Error.txt and the run ends
            ' without StopLog being called.
            m_log = New log
        Catch ex As Exception
            WriteLog("BMS-Connection / XML: " & ex.Message, ApplicationPath() & "Error.txt")
            Exit Sub
        End Try

        Try
            Debuglog = My.MySettings.Default.Debug
            ' Order matters: CheckArg sets Verarbeitungstyp, and CheckDB uses it to pick the SQL
            ' connection string.
            If CheckArg() = False Then Exit Sub
            If CheckDB() = False Then Exit Sub
            If Update_Loadid = False And Delete_data = False Then
                Select Case Verarbeitungstyp
                    Case "HOST"
                        sqlconn.ConnectionString = sConnectionString_Host
                        Verarbeiten()
                    Case "ZV"
                        sqlconn.ConnectionString = sConnectionString_ZV
                        Verarbeiten()
                    Case "BL"
                        sqlconn.ConnectionString = sConnectionstring_BL
                        Verarbeiten()
                End Select
            End If

            ' Load-id mode opens a fixed per-type output file. The StreamWriter constructor
            ' overwrites an existing file of that name.
            If Update_Loadid = True Then
                Select Case Verarbeitungstyp
                    Case "HOST"

                        uwr = New System.IO.StreamWriter("d:\edoka\update_host.txt")
                        sqlconn.ConnectionString = sConnectionString_Host
                        Verarbeiten_Update_Loadid()
                    Case "ZV"
                        uwr = New System.IO.StreamWriter("d:\edoka\update_zb.txt")
                        sqlconn.ConnectionString = sConnectionString_ZV
                        Verarbeiten_Update_Loadid()
                    Case "BL"
                        uwr = New System.IO.StreamWriter("d:\edoka\update_bl.txt")
                        sqlconn.ConnectionString = sConnectionstring_BL
                        Verarbeiten_Update_Loadid()
                End Select
                ' The flush and close run only when the routine returns normally; an exception
                ' skips them and jumps to the Catch below.
                uwr.Flush()
                uwr.Close()
            End If

            If Delete_data = True Then
                Select Case Verarbeitungstyp
                    Case "HOST"

                        sqlconn.ConnectionString = sConnectionString_Host
                        Verarbeiten_Delete_Data()
                    Case "ZV"

                        sqlconn.ConnectionString = sConnectionString_ZV
                        Verarbeiten_Delete_Data()
                    Case "BL"

                        sqlconn.ConnectionString = sConnectionstring_BL
                        Verarbeiten_Delete_Data()
                End Select
            End If
        Catch ex As Exception
            ' Exceptions from any branch are counted here, so the end of Main still runs and
            ' reports a failed run.
            journale.InsertJournale(ex.Message)
            ErrCnt += 1
        End Try

        MsgText = "EDKB01: Ende Import " & args(1) & " Total Datensätze: " & ZZTotal.ToString
        journale.InsertJournale(MsgText)
        journale.StopLog(4)
        ' ErrCnt decides the outcome: greater than zero logs a failed run with no mail, while zero
        ' logs the total and sends the OK mail.
        If ErrCnt > 0 Then
            m_log.Log("EDKB01 " & args(1) & " fehlerhaft beendet", 3)
            m_log.ende()
        Else
            m_log.Log("EDKB01 beendet - Total Datensätze: " & ZZTotal.ToString, 1)
            m_log.ende()
            Sendmail(My.MySettings.Default.OKMail, 0)
        End If
#End If
    End Sub
    ''' <summary>
    ''' Import loop. Both connections are opened, the first DB2 batch is read, and Odata gets its
    ''' schema. Each row is then mapped for its type, inserted into SQL Server, and given a status
    ''' in DB2. Batches are read again until one comes back empty or MaxRows is reached.
    ''' </summary>
    Public Sub Verarbeiten()
        Dim row As DataRow
        Try
            odbcconn.ConnectionString = sConnectionstring_DB2
            odbcconn.Open()
            sqlconn.Open()
            Get_ODBC(Verarbeitungstyp)
            ' Get_SQLDB must run before any Mapping call, because the Mapping routines take their
            ' row schema from Odata via NewRow.
            Get_SQLDB(Verarbeitungstyp)
            While IData.Rows.Count > 0
                For Each row In IData.Rows
                    zzread += 1
                    ' The limit is checked before the row is processed. With MaxRows 10000,
                    ' exactly 10000 rows are handled, and zzread ends at 10001 because it is
                    ' incremented for the row that triggers the exit.
                    If zz + ZZTotal >= CDbl(My.MySettings.Default.MaxRows) Then Exit While
                    Try
                        Select Case Verarbeitungstyp
                            Case "HOST"
                                Mapping_host(row)
                            Case "ZV"
                                Mapping_ZV(row)
                            Case "BL"
                                Mapping_BL(row)
                        End Select
                        ' DataAdapter.Update accepts the changes after a successful insert, so the
                        ' inserted row becomes Unchanged and the next call inserts only the newly
                        ' mapped row.
                        Insert_rec(Odata)
                        zzupdate += 1
                        Try
                            ' The OK status is written to DB2 only after the SQL insert succeeded.
                            Update_rec(row, My.MySettings.Default.OKStatus)
                            zzupdateodbc += 1
                        Catch ex As Exception
                            Try
                                ' UDOKID00 is read in a nested Try so that a failing column read
                                ' does not hide the original error.
                                MsgText = row("UDOKID00")
                            Catch ex1 As Exception
                                MsgText = ""
                            End Try
                            ErrCnt += 1
                            WriteLog("Error Update ODBC" & MsgText & ": " & ex.Message, ApplicationPath() & "Error.txt")
                            Try
                                ' If writing the OK status fails, ProvStatus is tried instead; if
                                ' that also fails, the whole batch loop stops.
                                Update_rec(row, My.MySettings.Default.ProvStatus)
                            Catch
                                Exit While
                            End Try
                        End Try
                    Catch ex As Exception
                        Try
                            MsgText = row("UDOKID00")
                        Catch ex1 As Exception
                            MsgText = ""
                        End Try
                        ErrCnt += 1
                        WriteLog("Error Insert SQL" & MsgText & ": " & ex.Message, ApplicationPath() & "Error.txt")
                        ' RejectChanges removes the Added row that failed, so the next Insert_rec
                        ' call does not try to insert it again.
                        Odata.RejectChanges()
                        ' This status write is not wrapped in a Try; if it throws, the exception
                        ' leaves the loop and reaches the outer Catch, which ends processing.
                        Update_rec(row, My.MySettings.Default.ProvStatus)
                    End Try
                    zz = zz + 1
                    If zz > 4999 Then
                        ZZTotal = ZZTotal + zz
                        zz = 0
                        Console.WriteLine("DS-Count: " & ZZTotal.ToString)
                    End If

                Next
                ' The loop ends only when this refill returns no rows.
                Get_ODBC(Verarbeitungstyp)
            End While
            odbcconn.Close()
            sqlconn.Close()
            ' Adds the rows left over since the last 5000-row flush.
            ZZTotal = ZZTotal + zz
            m_log.Log("EDKB01 " & args(1) & " beendet - " & ZZTotal.ToString & " Datensätze verarbeitet", 0)
        Catch ex As Exception

            journale.InsertJournale("EDKB01 Verarbeiten Error: " & ex.Message)

            m_log.Log("EDKB01 Verarbeiten Error: " & ex.Message, 3)
            ErrCnt += 1
        End Try

    End Sub
    ''' <summary>
    ''' Load-id mode. Each non-empty batch is saved to a timestamped XML file, the configured
    ''' per-type status statement runs once per batch, and the batch is read again until none is
    ''' left. It uses no SQL Server data and changes none of the counters.
    ''' </summary>
    Public Sub Verarbeiten_Update_Loadid()

        Dim dataset1 As DataSet
        Dim odbccmd As OdbcCommand
        Dim src As String


        Try
            ' Opens file number 110 in append mode with a per-second timestamp in its name; it is
            ' closed only on the normal path.
            FileSystem.FileOpen(110, "d:\edoka\" & Now.ToString("yyyyMMdd_HHmmss") & "_EDKB01DB2_" & Verarbeitungstyp & "_NotFound.txt", OpenMode.Append)

            odbcconn.ConnectionString = sConnectionstring_DB2
            odbcconn.Open()
            sqlconn.Open()
            Get_ODBC(Verarbeitungstyp)
            dataset1 = New DataSet
            dataset1.Tables.Clear()
            ' A DataTable can belong to only one DataSet, so Tables.Clear detaches IData before it
            ' is added again after each refill.
            dataset1.Tables.Add(IData)
            ' The milliseconds in the file name keep files from batches in the same second apart.
            dataset1.WriteXml("d:\edoka\" & Now.ToString("yyyyMMdd_HHmmssfff") & "_EDKB01DB2_" & Verarbeitungstyp & "_Unload.xml")
            While IData.Rows.Count > 0

                Select Case Verarbeitungstyp
                    Case "HOST"
                        src = My.MySettings.Default.StatusUpdateHost
                    Case "ZV"
                        src = My.MySettings.Default.StatusUpdateZV
                    Case "BL"
                        src = My.MySettings.Default.StatusUpdateBL
                End Select
                ' The setting text is executed as it is, with no placeholders replaced.
                odbccmd = New Odbc.OdbcCommand(src, odbcconn)
                odbccmd.CommandType = CommandType.Text
                odbccmd.CommandText = src
                ' The loop can end only when the refill after this statement returns no rows.
                odbccmd.ExecuteNonQuery()
                odbccmd.Dispose()

                Get_ODBC(Verarbeitungstyp)
                dataset1.Tables.Clear()
                dataset1.Tables.Add(IData)
                If IData.Rows.Count > 0 Then dataset1.WriteXml("d:\edoka\" & Now.ToString("yyyyMMdd_HHmmssfff") & "_EDKB01DB2_" & Verarbeitungstyp & "_Unload.xml")
            End While
            FileSystem.FileClose(110)
            odbcconn.Close()
            sqlconn.Close()
            ZZTotal = ZZTotal + zz
            m_log.Log("EDKB01 " & args(1) & " beendet - " & ZZTotal.ToString & " Datensätze verarbeitet", 0)
        Catch ex As Exception

            journale.InsertJournale("EDKB01 Verarbeiten Error: " & ex.Message)

            m_log.Log("EDKB01 Verarbeiten Error: " & ex.Message, 3)
            ErrCnt += 1
        End Try

    End Sub
    Public Sub Update_Status(ByVal Verarbeitungstyp As String)

    End Sub
    ''' <summary>
    ''' Delete mode. For each DB2 row, the SQL record with the same load id is looked up. If it is
    ''' found and deleted, OKStatauDelete is written to DB2; otherwise ProvStatusDelete is written.
    ''' The 5000-row flush and the MaxRows limit work as in Verarbeiten.
    ''' </summary>
    Public Sub Verarbeiten_Delete_Data()

        Dim row As DataRow
        Try
            odbcconn.ConnectionString = sConnectionstring_DB2
            odbcconn.Open()
            sqlconn.Open()
            Get_ODBC(Verarbeitungstyp)
            While IData.Rows.Count > 0
                For Each row In IData.Rows
                    zzread += 1
                    If zz + ZZTotal >= CDbl(My.MySettings.Default.MaxRows) Then Exit While
                    ' A successful lookup sets Dokumentid and PK, which Delete_Dokument needs
                    ' immediately afterwards.
                    If Check_Dokumentid_del(row) = True Then
                        If Delete_Dokument(row) = True Then
                            zzupdate = zzupdate + 1
                            Update_rec(row, My.MySettings.Default.OKStatauDelete)

                            zzupdateodbc = zzupdateodbc + 1
                        Else

                            Update_rec(row, My.MySettings.Default.ProvStatusDelete)
                        End If
                    Else

                        Update_rec(row, My.MySettings.Default.ProvStatusDelete)

                    End If
                    zz = zz + 1
                    If zz > 4999 Then
                        ZZTotal = ZZTotal + zz
                        zz = 0
                        Console.WriteLine("DS-Count: " & ZZTotal.ToString)
                    End If

                Next
                Get_ODBC(Verarbeitungstyp)
            End While
            odbcconn.Close()
            sqlconn.Close()
            ZZTotal = ZZTotal + zz
            m_log.Log("EDKB01 " & args(1) & " beendet - " & ZZTotal.ToString & " Datensätze verarbeitet", 0)
        Catch ex As Exception

            journale.InsertJournale("EDKB01 Verarbeiten Error: " & ex.Message)

            m_log.Log("EDKB01 Verarbeiten Error: " & ex.Message, 3)
            ErrCnt += 1
        End Try

    End Sub

    ''' <summary>
    ''' Copies HOST source columns into a new Odata row under the target column names. Both date
    ''' columns are reformatted to yyyyMMdd text, and reference lines and standamdatum are set to
    ''' empty.
    ''' </summary>
    Public Sub Mapping_host(ByRef r As DataRow)
        Dim newrow As DataRow = Odata.NewRow

        newrow("anzahlseiten") = r("Pages")
        newrow("dokumentid") = r("mailingid")
        newrow("nachvollziehbarkeit") = r("traceability")
        newrow("xomadocid") = r("xomadocid")
        newrow("MailingProduct") = r("codemailintlid")
        newrow("MailingProductBezeichnung") = r("Mailingproduct")
        newrow("Valutadatum") = Format(CDate(r("Creationdate")), "yyyyMMdd")
        newrow("Archivdatum") = r("dmerst00")
        newrow("valutadatum1") = Format(CDate(r("valutadate")), "yyyyMMdd")
        newrow("betreffzeile") = r("arctitle")

        ' Fills valorennr and isinnr by splitting the source value, as described at valor_isin.
        valor_isin(newrow, r)
        newrow("standamdatum") = ""
        newrow("ex") = r("copycode")
        newrow("partnernr_inhaber") = r("bpkeynrinhab")
        newrow("partnername_inhaber") = r("bpnameinhab")
        newrow("partnernr_zusteller") = r("bpkeynrsend")
        newrow("partnername_zusteller") = r("bpnamesend")
        newrow("manr") = r("userid")
        newrow("metatype") = r("metatype")
        newrow("ordertype") = r("ordertyp")
        newrow("loadid") = r("udokid00")
        newrow("vvextern1") = r("macckeynr")
        newrow("vvextern2") = r("contkeynr")
        newrow("referenzzeile1") = ""
        newrow("Referenzzeile2") = ""
        newrow("transactnr") = r("ordernr")
        ' Stamped with local time when the row is mapped, not when it is inserted.
        newrow("inserttimestamp") = Now()
        Odata.Rows.Add(newrow)
    End Sub
    ''' <summary>
    ''' Splits valoridr into a number part and a 12-character ISIN part when the last 12 characters
    ''' do not start with a digit.
    ''' </summary>
    Public Sub valor_isin(ByVal newrow As DataRow, ByVal r As DataRow)
        Dim valor As String
        Dim valor1 As String
        Dim isin As String
        Dim lastchar As String
        Try
            valor = ""
            valor1 = ""
            isin = ""
            lastchar = ""
            ' Both columns get an empty default, so every exit path leaves them with a value.
            newrow("valorennr") = ""
            newrow("isinnr") = ""
            ' A DBNull cannot be converted to String, so that case jumps to the Catch, which
            ' copies valorid instead.
            valor = r("valoridr")
            ' Values shorter than 12 characters cannot hold an ISIN, so the plain valorid column
            ' is used.
            If valor.Length < 12 Then
                newrow("valorennr") = r("valorid")
                Exit Sub
            End If
            valor1 = Left(valor, Len(valor) - 12)
            isin = Right(valor, 12)
            lastchar = Left(isin, 1)
            ' Example: "1234567CH0012345678" has 19 characters and its last 12 begin with "C", so
            ' it splits into "1234567" and "CH0012345678". "123456789012345" gives "456789012345",
            ' which begins with a digit, so the whole value goes to Valorennr.
            If lastchar <> "1" And lastchar <> "2" And lastchar <> "3" And lastchar <> "4" And lastchar <> "5" And lastchar <> "6" And lastchar <> "7" And lastchar <> "8" And lastchar <> "9" And lastchar <> "0" Then

                newrow("Valorennr") = valor1
                newrow("IsinNr") = isin
            Else
                newrow("Valorennr") = valor
            End If
        Catch ex As Exception
            newrow("Valorennr") = r("Valorid")
        End Try

    End Sub
    ''' <summary>
    ''' Maps a ZV source row. NEVVG fields lose their leading zeros, dates are turned into
    ''' dd.MM.yyyy text, the partner number is zero-padded, and the amount is stored as a whole
    ''' number of hundredths.
    ''' </summary>
    Public Sub Mapping_ZV(ByRef r As DataRow)
        Dim newrow As DataRow = Odata.NewRow
        Dim nrpar As String

        newrow("nrauf00") = r("nrauf00")
        Debugprint("nrauf00")
        newrow("nevvg00") = Format_NEVVG(r("nevvg00"))
        Debugprint("nevvg00")
        newrow("dmval00") = Format(CDate(r("dmval00")), "dd.MM.yyyy")
        Debugprint("dmval00")
        ' valdat keeps the raw source value, while dmval00 holds the formatted text.
        newrow("valdat") = r("dmval00")
        Debugprint("valdat")
        newrow("NRBCL00") = r("NRBCL00")
        Debugprint("NRBCL00")
        newrow("nrdoc00") = r("nrdoc00")
        Debugprint("nrdoc00")
        newrow("nevvg01") = Format_NEVVG(r("nevvg01"))
        newrow("NRREF00") = r("NRREF00")
        newrow("NRDOT00") = r("NRDOT00")

        ' Stores the amount in hundredths; for example, 12.34 becomes 1234. CInt rounds halves to
        ' the nearest even integer.
        newrow("BTBET00") = CInt(r("BTBET00") * 100)
        newrow("CDZAH00") = r("CDZAH00")
        newrow("NRPCK00") = r("NRPCK00")
        newrow("NRPOS00") = r("NRPOS00")
        nrpar = Trim(r("NRPAR00"))
        ' Left-pads to at least 9 characters, so "12345" becomes "000012345". Longer values stay
        ' unchanged.
        Do While Len(nrpar) < 9
            nrpar = "0" & nrpar
        Loop

        newrow("NRPAR00") = nrpar

        newrow("CDWAEAI") = r("CDWAEAI")
        newrow("BESAD00") = r("BESAD00")
        newrow("BEEAD00") = r("BEEAD00")
        newrow("CDVARC00") = r("CDVAR00")
        newrow("NEVVG02") = Format_NEVVG(r("NEVVG02"))
        Debugprint("nevvg02")
        ' A missing archive date, or one in the year 1970, is replaced with the formatted value
        ' date.
        If r("dmarc00") Is DBNull.Value Then
            newrow("dmarc00") = Format(CDate(r("dmval00")), "dd.MM.yyyy")
            Debugprint("dmarc00 NULL")
        Else
            If Year(CDate(r("dmarc00"))) = 1970 Then

                newrow("dmarc00") = Format(CDate(r("dmval00")), "dd.MM.yyyy")
                Debugprint("dmarc00 1970")
            Else
                newrow("DMARC00") = r("DMARC00")
            End If
        End If

        newrow("inserttimestamp") = Now()
        newrow("loadid") = r("UDOKID00")
        newrow("Betrag") = r("BTBET00")
        newrow("BTBET00") = CInt(newrow("Betrag") * 100)
        Odata.Rows.Add(newrow)
        Debugprint("Mapping OK:" + newrow("loadid"))
        Debugprint("")
    End Sub
    ''' <summary>
    ''' Removes leading zeros: "000123" becomes "123", and "0000" becomes an empty string. The Catch
    ''' returns whatever has been stripped so far.
    ''' </summary>
    Public Function Format_NEVVG(ByRef s As String) As String

        Dim st As String
        st = s
        Try
            While Len(st) > 0 And Left(st, 1) = "0"
                st = st.Substring(1, Len(st) - 1)
            End While
            Return st

        Catch ex As Exception
            Return st


        End Try

    End Function

    ''' <summary>
    ''' Maps a BL source row. It also checks whether the holder is a VI partner, and if so, and the
    ''' KubeMail setting is the string "True", it calls the mail procedure before the row is added.
    ''' </summary>
    Public Sub Mapping_BL(ByVal r)
        Dim newrow As DataRow = Odata.NewRow
        Dim nrpar00 As Integer
        newrow("partnernr_inhaber") = r("bpkeynrinhab")
        newrow("partnername_inhaber") = r("bpnameinhab")
        newrow("Valutadatum") = Format(CDate(r("Creationdate")), "yyyyMMdd")
        newrow("dokumentid") = r("mailingid")
        newrow("standamdatum") = ""
        newrow("loadid") = r("udokid00")
        newrow("inserttimestamp") = Now()
        newrow("bl_status") = 0
        newrow("Delete_edoka_host") = 0
        newrow("MailingProductID") = r("codemailintlid")
        newrow("MailingProductBezeichnung") = r("Mailingproduct")
        newrow("metatype") = r("metatype")
        newrow("ordertype") = r("ordertype")
        ' The holder number is converted to Integer here; if the conversion fails, the exception
        ' reaches the Catch in Verarbeiten and is counted as an insert error.
        nrpar00 = check_Vi(newrow("partnernr_inhaber"))
        If nrpar00 > 0 Then
            If My.MySettings.Default.KubeMail = "True" Then
                ' This mail call runs before Insert_rec, so it happens even if the later insert
                ' fails.
                Send_KubeMail(nrpar00, newrow("dokumentid"))
            End If

        End If
        Odata.Rows.Add(newrow)
    End Sub
    Private Function check_Vi(ByVal nrpar00 As Integer) As Integer
        Dim cmd As New Data.SqlClient.SqlCommand
        Dim tab As DataTable
        cmd.Connection = sqlconn

        cmd.CommandText = "dbo.sp_edex_bl_check_vipartner"
        cmd.Parameters.Add(New SqlClient.SqlParameter("@nrPAR00", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, nrpar00))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@OK", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@MANR", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))
        cmd.CommandType = CommandType.StoredProcedure
        tab = New DataTable
        Dim da = New SqlClient.SqlDataAdapter(cmd)
        Try
            ' Output parameter values become readable once the reader has closed, which Fill does
            ' before returning.
            da.Fill(tab)
            If cmd.Parameters("@ok").Value = 0 Then
                Return cmd.Parameters("@manr").Value
            Else
                Return 0
            End If
        Catch ex As Exception
            WriteLog("Check_VI: " & ex.Message, ApplicationPath() & "Error.txt")
            Return 0
        Finally

            cmd.Dispose()
            da.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Calls the mail procedure with the recipient number and the document id and returns its
    ''' result table. After an error it logs the error and returns Nothing, because that path has no
    ''' Return.
    ''' </summary>
    Private Function Send_KubeMail(ByVal empf As Integer, ByVal dokumentid As String) As DataTable
        Dim cmd As New Data.SqlClient.SqlCommand
        cmd.CommandText = "dbo.SP_edex_bl_hdmail"
        cmd.CommandType = CommandType.StoredProcedure
        Dim tab As New DataTable
        Dim da As New SqlClient.SqlDataAdapter(cmd)
        cmd.Connection = sqlconn

        Try
            cmd.Parameters.Add(New SqlClient.SqlParameter("@empfaenger", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, empf))

            cmd.Parameters.Add(New SqlClient.SqlParameter("@dokumentid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokumentid))
            da.Fill(tab)
            Return tab
        Catch ex As Exception
            WriteLog("Send KubeMail: " & ex.Message, ApplicationPath() & "Error.txt")
        Finally
            cmd.Dispose()
            da.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Only message code 0 builds a subject and body, from the run counters; any other code sends
    ''' empty text. Returns False if the mailer throws.
    ''' </summary>
    Function Sendmail(ByVal email As String, ByVal msg As Integer) As Boolean
        Dim body As String = ""
        Dim subject As String = ""
        Dim mailer As New Common.Common
        Select Case msg
            Case 0
                subject = "EDKB01 " & args(1) & " - Return 0: Verarbeitung ordnungsgemäss durchgeführt - " & Format(Now, "yyyyMMddHHmmss")
                body = "EDKB01 " & args(1) & vbCrLf & vbCrLf &
                    "Datensätze OnDemand gelesen: " & zzread.ToString & vbCrLf &
                    "Datensätze Edoka    aktualisiert: " & zzupdate.ToString & vbCrLf &
                    "Datensätze OnDemand aktualisiert: " & zzupdateodbc.ToString & vbCrLf &
                    "Abzahl Fehler: " & ErrCnt.ToString
        End Select
        m_log.Log("Mail: " & subject, 1)
        m_log.Log("Mail: " & body, 1)
        Console.WriteLine(body)
        Try
            mailer.SendMail(email, subject, body)
            Return True
        Catch ex As Exception
            m_log.Log("EDKB01: ehler: Sendmail: " + ex.Message, 3)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes the DB2 connection first and then the SQL connection for the current type,
    ''' so Main stops before processing if either one is unreachable. A DB2 failure is written only
    ''' to Error.txt.
    ''' </summary>
    Public Function CheckDB() As Boolean
        Try
            odbcconn.ConnectionString = sConnectionstring_DB2
            odbcconn.Open()
            odbcconn.Close()
        Catch ex As Exception
            WriteLog("ODBC-Connection: " & sConnectionstring_DB2 & ": " & ex.Message, ApplicationPath() & "Error.txt")
            Return False
        End Try
        Try

            Select Case Verarbeitungstyp
                Case "HOST"
                    sqlconn.ConnectionString = sConnectionString_Host
                Case "ZV"
                    sqlconn.ConnectionString = sConnectionString_ZV
                Case "BL"
                    sqlconn.ConnectionString = sConnectionstring_BL

            End Select
            sqlconn.Open()

            sqlconn.Close()
            Return True
        Catch ex As Exception
            WriteLog("SQL-Connection: " & sqlconn.ConnectionString & ": " & ex.Message, ApplicationPath() & "Error.txt")
            m_log.Log("SQL-Connection: " & sqlconn.ConnectionString & ": " & ex.Message, 3)
            m_log.ende()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Picks the import or the delete select for the type, then clears and refills IData. The table
    ''' keeps its columns across refills and holds only the new batch.
    ''' </summary>
    Public Function Get_ODBC(ByVal Type As String)
        Dim selectstatement As String
        If Delete_data = False Then

            Select Case Type
                Case "HOST"
                    selectstatement = My.MySettings.Default.DB2HostSelect
                Case "ZV"
                    selectstatement = My.MySettings.Default.DB2ZVSelect
                Case "BL"
                    selectstatement = My.MySettings.Default.DB2BLSelect
            End Select
        End If
        If Delete_data = True Then
            Select Case Type
                Case "HOST"
                    selectstatement = My.MySettings.Default.DB2HOSTSelectDelete
                Case "ZV"
                    selectstatement = My.MySettings.Default.DB2ZVSelectDelete
                Case "BL"
                    selectstatement = My.MySettings.Default.DB2BLSelectDelete

            End Select
        End If
        ' The adapter's empty command is replaced by cmd below; Fill uses the connection the
        ' caller has already opened.
        Dim da As New OdbcDataAdapter("", odbcconn)
        Dim cmd As New Odbc.OdbcCommand
        cmd.Connection = odbcconn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = selectstatement
        da.SelectCommand = cmd
        IData.Rows.Clear()
        da.Fill(IData)

    End Function
    ''' <summary>
    ''' Fills Odata with the result of the type's SQL_Empty_* select. Odata thereby gets the target
    ''' columns that NewRow uses in the Mapping routines.
    ''' </summary>
    Public Function Get_SQLDB(ByVal Type As String)
        Dim selectstatement As String
        Dim cmd As New Data.SqlClient.SqlCommand
        Select Case Type
            Case "HOST"
                selectstatement = My.MySettings.Default.SQL_Empty_HOST
            Case "ZV"
                selectstatement = My.MySettings.Default.SQL_Empty_ZV
            Case "BL"
                selectstatement = My.MySettings.Default.SQL_Empty_BL
        End Select
        Dim da As New SqlClient.SqlDataAdapter(selectstatement, sqlconn)

        cmd.Connection = sqlconn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = selectstatement
        da.SelectCommand = cmd
        Odata.Rows.Clear()
        da.Fill(Odata)
    End Function
    ''' <summary>
    ''' A SqlCommandBuilder derives the INSERT from the same select used by Get_SQLDB, and Update
    ''' then sends one INSERT for each Added row in the module's Odata table, which is also what
    ''' Verarbeiten passes in.
    ''' </summary>
    Public Sub Insert_rec(ByVal dt As DataTable)
        Dim Selectstatement As String
        Select Case Verarbeitungstyp
            Case "HOST"
                Selectstatement = My.MySettings.Default.SQL_Empty_HOST
            Case "ZV"
                Selectstatement = My.MySettings.Default.SQL_Empty_ZV
            Case "BL"
                Selectstatement = My.MySettings.Default.SQL_Empty_BL
        End Select
        Using da As New SqlClient.SqlDataAdapter(Selectstatement, sqlconn)

            Using sqlcb As New SqlClient.SqlCommandBuilder(da)
                da.InsertCommand = sqlcb.GetInsertCommand
                da.Update(Odata)
                sqlcb.Dispose()
            End Using
            da.Dispose()
        End Using

    End Sub
    ''' <summary>
    ''' Writes a status for one row back to DB2, using the mode-specific statement for the type.
    ''' Placeholders are filled with the status, the current time and the row's udokid00. It does
    ''' nothing when the UpdateStatus setting is the string "False", and exceptions go to the
    ''' caller.
    ''' </summary>
    Public Sub Update_rec(ByVal r As DataRow, ByVal status As Integer)
        Dim Statement As String
        Dim Mutationsdatum As String
        Dim cmd As OdbcCommand
        If My.MySettings.Default.UpdateStatus = "False" Then Exit Sub
        ' Formats the time in DB2's character timestamp layout; for example, 14:05:09 gives a text
        ' ending in "-14.05.09".
        Mutationsdatum = Format(Now, "yyyy-MM-dd-HH.mm.ss")
        Debugprint(Mutationsdatum)

        If Delete_data = False Then
            Select Case Verarbeitungstyp
                Case "HOST"
                    Statement = My.MySettings.Default.DB2HOSTUpdate

                    Statement = Statement.Replace("&NRSTATUS&", status.ToString)
                    Statement = Statement.Replace("&DMMUTA00&", Mutationsdatum)
                    Statement = Statement.Replace("&UDOKID&", r("udokid00"))
                    cmd = New OdbcCommand(Statement, odbcconn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = Statement
                    cmd.ExecuteNonQuery()
                Case "ZV"

                    Statement = My.MySettings.Default.DB2ZVUpdate

                    Statement = Statement.Replace("&NRSTATUS&", status.ToString)
                    Statement = Statement.Replace("&DMMUTA00&", Mutationsdatum)
                    Statement = Statement.Replace("&UDOKID&", r("udokid00"))
                    Debugprint(Statement)
                    cmd = New OdbcCommand(Statement, odbcconn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = Statement
                    cmd.ExecuteNonQuery()
                Case "BL"


                    Statement = My.MySettings.Default.DB2BLUpdate

                    Statement = Statement.Replace("&NRSTATUS&", status.ToString)
                    Statement = Statement.Replace("&DMMUTA00&", Mutationsdatum)
                    Statement = Statement.Replace("&UDOKID&", r("udokid00"))
                    Debugprint(Statement)
                    cmd = New OdbcCommand(Statement, odbcconn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = Statement
                    cmd.ExecuteNonQuery()
            End Select
        End If
        If Delete_data = True Then
            Select Case Verarbeitungstyp
                Case "HOST"
                    Statement = My.MySettings.Default.DB2HOSTUpdateDelete

                    Statement = Statement.Replace("&NRSTATUS&", status.ToString)
                    Statement = Statement.Replace("&DMMUTA00&", Mutationsdatum)
                    Statement = Statement.Replace("&UDOKID&", r("udokid00"))
                    cmd = New OdbcCommand(Statement, odbcconn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = Statement
                    cmd.ExecuteNonQuery()
                Case "ZV"

                    Statement = My.MySettings.Default.DB2ZVUpdateDelete

                    Statement = Statement.Replace("&NRSTATUS&", status.ToString)
                    Statement = Statement.Replace("&DMMUTA00&", Mutationsdatum)
                    Statement = Statement.Replace("&UDOKID&", r("udokid00"))
                    Debugprint(Statement)
                    cmd = New OdbcCommand(Statement, odbcconn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = Statement
                    cmd.ExecuteNonQuery()
                Case "BL"


                    Statement = My.MySettings.Default.DB2BLUpdateDelete

                    Statement = Statement.Replace("&NRSTATUS&", status.ToString)
                    Statement = Statement.Replace("&DMMUTA00&", Mutationsdatum)
                    Statement = Statement.Replace("&UDOKID&", r("udokid00"))
                    Debugprint(Statement)
                    cmd = New OdbcCommand(Statement, odbcconn)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = Statement
                    cmd.ExecuteNonQuery()
            End Select
        End If
        cmd.Dispose()
    End Sub
    ''' <summary>
    ''' Looks up the SQL record by mailing id (HOST, BL) or by nrdoc00 and nrdot00 (ZV). If nothing
    ''' is found, it logs to HOST_Update.txt and returns False; otherwise it sets Dokumentid and PK
    ''' from the first row.
    ''' </summary>
    Public Function Check_Dokumentid(ByVal r As DataRow) As Boolean
        Dim selectstatement As String
        Dim cmd As New Data.SqlClient.SqlCommand
        Select Case Verarbeitungstyp
            Case "HOST"
                selectstatement = My.MySettings.Default.SQL_HOST_Check_Dokumentid
                selectstatement = selectstatement.Replace("&MailingID&", r("MailingID"))
            Case "ZV"
                selectstatement = My.MySettings.Default.SQL_ZV_Check_Dokumentid
                selectstatement = selectstatement.Replace("&nrdoc00&", r("nrdoc00"))
                selectstatement = selectstatement.Replace("&nrdot00&", r("nrdot00"))
            Case "BL"
                selectstatement = My.MySettings.Default.SQL_BL_Check_Dokumentid
                selectstatement = selectstatement.Replace("&mailingid&", r("mailingid"))
        End Select

        Debugprint(selectstatement)
        Dim da As New SqlClient.SqlDataAdapter(selectstatement, sqlconn)

        cmd.Connection = sqlconn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = selectstatement
        da.SelectCommand = cmd
        ' Reuses Odata as the lookup buffer, so any mapped rows it held are dropped. Fill adds the
        ' lookup's columns to any schema already present, and Item(0) and Item(1) are read by
        ' position.
        Odata.Rows.Clear()
        da.Fill(Odata)
        If Odata.Rows.Count < 1 Then
            If Verarbeitungstyp = "HOST" Or Verarbeitungstyp = "BL" Then
                WriteLog("Dokumentid fehlt:" & r("Mailingid").ToString, ApplicationPath() & "HOST_Update.txt")
            Else
                WriteLog("Dokumentid fehlt:" & r("nrdoc00").ToString, ApplicationPath() & "HOST_Update.txt")
            End If
            Return False
        End If
        Dokumentid = Odata.Rows(0).Item(0)
        PK = Odata.Rows(0).Item(1)

        Return True


    End Function
    ''' <summary>
    ''' Same lookup as Check_Dokumentid, but every type searches by load id (udokid00). In delete
    ''' mode Odata has no schema before the first lookup, so Item(0) and Item(1) are the first two
    ''' columns of the lookup query.
    ''' </summary>
    Public Function Check_Dokumentid_del(ByVal r As DataRow) As Boolean
        Dim selectstatement As String
        Dim cmd As New Data.SqlClient.SqlCommand
        Select Case Verarbeitungstyp
            Case "HOST"
                selectstatement = My.MySettings.Default.SQL_HOST_Check_Dokumentid_del
                selectstatement = selectstatement.Replace("&loadid&", r("udokid00"))
            Case "ZV"
                selectstatement = My.MySettings.Default.SQL_ZV_Check_Dokumentid_del
                selectstatement = selectstatement.Replace("&loadid&", r("udokid00"))
            Case "BL"
                selectstatement = My.MySettings.Default.SQL_BL_Check_Dokumentid_del
                selectstatement = selectstatement.Replace("&loadid&", r("udokid00"))
        End Select

        Debugprint(selectstatement)
        Dim da As New SqlClient.SqlDataAdapter(selectstatement, sqlconn)

        cmd.Connection = sqlconn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = selectstatement
        da.SelectCommand = cmd
        Odata.Rows.Clear()
        da.Fill(Odata)
        If Odata.Rows.Count < 1 Then
            WriteLog("Dokumentid fehlt:" & r("udokid00").ToString, ApplicationPath() & "HOST_Update.txt")
            Return False
        End If
        Dokumentid = Odata.Rows(0).Item(0)
        PK = Odata.Rows(0).Item(1)

        Return True
    End Function

    ''' <summary>
    ''' Builds the load-id update from the settings and writes it to uwr instead of running it. BL
    ''' has no &amp;PK&amp; replacement. uwr is opened only in the UDOKID branch of Main; outside
    ''' that mode the write throws and False is returned.
    ''' </summary>
    Public Function Update_dokument(ByVal r As DataRow) As Boolean
        Dim src As String
        Try
            Select Case Verarbeitungstyp
                Case "HOST"
                    src = My.MySettings.Default.SQL_HOST_Update_Loadid
                    src = src.Replace("&Loadid&", r("udokid00"))
                    src = src.Replace("&DOKID&", r("mailingid"))
                    src = src.Replace("&PK&", PK)
                Case "ZV"
                    src = My.MySettings.Default.SQL_ZV_Update_LoadID
                    src = src.Replace("&Loadid&", r("udokid00"))
                    src = src.Replace("&DOKID&", r("nrdoc00"))
                    src = src.Replace("&PK&", PK)
                Case "BL"
                    src = My.MySettings.Default.SQL_BL_Update_Loadid
                    src = src.Replace("&Loadid&", r("udokid00"))
                    src = src.Replace("&DOKID&", r("mailingid"))

            End Select
            uwr.WriteLine(src)
            Return True
        Catch ex As Exception
            Return False
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Builds the per-type delete statement from the load id and the Dokumentid and PK left by the
    ''' last successful lookup, then runs it on sqlconn. Any error returns False, and the caller
    ''' then writes ProvStatusDelete.
    ''' </summary>
    Public Function Delete_Dokument(ByVal r As DataRow) As Boolean
        Dim src As String
        Dim sqlcmd As New Data.SqlClient.SqlCommand
        Try
            Select Case Verarbeitungstyp
                Case "HOST"
                    src = My.MySettings.Default.SQL_HOST_Delete
                    src = src.Replace("&Loadid&", r("udokid00"))
                    src = src.Replace("&PK&", PK)
                    src = src.Replace("&DOKID&", Dokumentid)
                Case "ZV"
                    src = My.MySettings.Default.SQL_ZV_Delete
                    src = src.Replace("&Loadid&", r("udokid00"))
                    src = src.Replace("&PK&", PK)
                    src = src.Replace("&DOKID&", Dokumentid)
                Case "BL"
                    src = My.MySettings.Default.SQL_BL_Delete
                    src = src.Replace("&Loadid&", r("udokid00"))
                    src = src.Replace("&DOKID&", Dokumentid)

            End Select
            sqlcmd.Connection = sqlconn
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = src
            ' Opens sqlconn only if it is not already open; in delete mode Verarbeiten_Delete_Data
            ' has normally opened it already.
            If sqlconn.State <> ConnectionState.Open Then sqlconn.Open()
            sqlcmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
        End Try


    End Function
    ''' <summary>
    ''' Callers pass 0 for progress, 1 for success and mail text, and 3 for errors, and they call
    ''' ende after a message that ends the run.
    ''' </summary>
    Public Class log
        Public Function Log(ByVal msg As String, Optional ByVal type As Integer = 0)
        End Function
        Public Function start()
        End Function
        Public Function ende()
        End Function
    End Class

End Module
