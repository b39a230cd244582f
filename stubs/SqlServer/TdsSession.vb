' Stand-in for Microsoft SQL Server: one TDS connection. SQL batches, sp_executesql and stored
' procedures run as SQLite SQL on the file of the login's database.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class TdsParameter
    Public Name As String
    Public Type As String
    Public Value As Object
    Public IsOutput As Boolean
End Class

Public Class TdsColumn
    Public Name As String
    Public Type As String
    Public BaseTable As String
    Public BaseColumn As String
    Public IsKey As Boolean
    Public IsIdentity As Boolean
End Class

Public Class TdsResult
    Public Columns As List(Of TdsColumn)
    Public Rows As New List(Of Object())
    Public Count As Integer = -1
    Public BrowseTable As Boolean
End Class

Public Class TdsSession
    Private m_Client As TcpClient
    Private m_Database As SqliteConnection
    Private m_FmtOnly As Boolean
    Private m_BrowseTable As Boolean
    Private m_Out As New MemoryStream
    Private m_W As New BinaryWriter(m_Out)

    Public Sub New(ByVal client As TcpClient)
        m_Client = client
    End Sub

    Public Sub New(ByVal database As SqliteConnection)
        m_Database = database
    End Sub

    Public Sub Run()
        Try
            Dim stream = m_Client.GetStream()
            Dim type As Byte
            Dim message = ReadMessage(stream, type)
            While message IsNot Nothing
                m_Out.SetLength(0)
                ' Message types without a case here, such as the transaction manager requests that
                ' SqlClient sends for BeginTransaction, get a reply with no tokens, whereas SQL
                ' Server would start, commit or roll back a transaction.
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION not supported, INSTOPT, MARS
                        m_W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10
                        Login(message)
                    Case &H1
                        SqlBatch(message)
                    Case &H3
                        Rpc(message)
                    Case &H6 ' attention
                        WriteDone(&HFD, &H20, 0)
                End Select
                Send(stream)
                message = ReadMessage(stream, type)
            End While
        Catch ex As Exception
            Console.Error.WriteLine("TDS connection ended: " & ex.Message)
        Finally
            m_Client.Dispose()
            If m_Database IsNot Nothing Then m_Database.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByVal stream As NetworkStream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(ByVal stream As NetworkStream)
        Dim data = m_Out.ToArray()
        Dim offset = 0
        Dim packet = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            stream.Write(New Byte() {4, If(offset + size = data.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, packet And 255, 0})
            stream.Write(data, offset, size)
            offset += size
            packet += 1
        Loop While offset < data.Length
    End Sub

    ''' <summary>
    ''' Unlike SQL Server, no user name or password is checked and any login succeeds. A database
    ''' that does not exist is created as a new SQLite file instead of failing the login.
    ''' </summary>
    Private Sub Login(ByVal message As Byte())
        Dim name = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        ' An empty database name opens master here, whereas SQL Server would use the login's
        ' default database.
        If name = "" Then name = "master"
        m_Database = OpenDatabase(name)
        WriteEnvChange(1, name, "master")
        ' collation Latin1 CI_AS, sort id 52: code page 1252
        WriteToken(&HE3, Sub(t) t.Write(New Byte() {7, 5, 9, 4, &HD0, 0, 52, 0}))
        WriteEnvChange(4, "4096", "4096")
        WriteToken(&HAD, Sub(t)
                             t.Write(New Byte() {1, &H74, 0, 0, 4})
                             WriteBVarchar(t, "Microsoft SQL Server")
                             t.Write(New Byte() {15, 0, 7, &HD0})
                         End Sub)
        WriteDone(&HFD, 0, 0)
    End Sub

    Private Sub SqlBatch(ByVal message As Byte())
        Dim headers = BitConverter.ToInt32(message, 0)
        Dim results As New List(Of TdsResult)
        Try
            RunBatch(Encoding.Unicode.GetString(message, headers, message.Length - headers), New List(Of TdsParameter), results)
            WriteResults(results, &HFD, False)
        Catch ex As Exception
            WriteFailure(results, &HFD, &HFD, ex.Message)
        End Try
    End Sub

    Private Sub Rpc(ByVal message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength = r.ReadUInt16()
        Dim name = "sp_executesql"
        If nameLength = &HFFFF Then r.ReadUInt16() Else name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        r.ReadUInt16()
        Dim params As New List(Of TdsParameter)
        While r.BaseStream.Position < r.BaseStream.Length
            params.Add(ReadParameter(r))
        End While

        Dim results As New List(Of TdsResult)
        Try
            If ProcedureName(name) = "sp_executesql" Then
                ' The declaration list in the second sp_executesql argument is skipped without any
                ' check, and parameters are matched to the statement by name alone.
                RunBatch(params(0).Value, params.Skip(2).ToList(), results)
            Else
                RunProcedure(name, params, results)
            End If
            WriteResults(results, &HFF, True)
            m_W.Write(CByte(&H79))
            m_W.Write(0)
            For i = 0 To params.Count - 1
                If params(i).IsOutput Then
                    m_W.Write(CByte(&HAC))
                    m_W.Write(CUShort(i))
                    WriteBVarchar(m_W, params(i).Name)
                    m_W.Write(New Byte() {1, 0, 0, 0, 0, 0, 0})
                    WriteTypeInfo(m_W, params(i).Type)
                    WriteValue(m_W, params(i).Type, params(i).Value)
                End If
            Next
            WriteDone(&HFE, 0, 0)
        Catch ex As Exception
            WriteFailure(results, &HFF, &HFE, ex.Message)
        End Try
    End Sub

    Private Function ReadParameter(ByVal r As BinaryReader) As TdsParameter
        Dim p As New TdsParameter
        p.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
        p.IsOutput = (r.ReadByte() And 1) = 1
        Dim token = r.ReadByte()
        Dim bytes As Byte() = Nothing
        Select Case token
            Case &H26, &H68, &H6D, &H6F ' int, bit, float, datetime (nullable)
                p.Type = If(token = &H68, "bit", If(token = &H6D, "float", If(token = &H6F, "datetime", If(r.ReadByte() = 8, "bigint", "int"))))
                If token <> &H26 Then r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then
                    p.Value = DBNull.Value
                ElseIf p.Type = "datetime" Then
                    p.Value = If(length = 4, New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16()), New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadInt32() / 0.3)))
                Else
                    Dim value = r.ReadBytes(length)
                    Select Case If(token = &H26, "int", p.Type) & length
                        Case "int1", "bit1" : p.Value = value(0)
                        Case "int2" : p.Value = BitConverter.ToInt16(value, 0)
                        Case "int4" : p.Value = BitConverter.ToInt32(value, 0)
                        Case "int8" : p.Value = BitConverter.ToInt64(value, 0)
                        Case "float4" : p.Value = CDbl(BitConverter.ToSingle(value, 0))
                        Case "float8" : p.Value = BitConverter.ToDouble(value, 0)
                    End Select
                End If
                Return p
            Case &HA7, &HAF, &HE7, &HEF ' varchar, char, nvarchar, nchar
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                If max <> &HFFFF Then
                    Dim length = r.ReadUInt16()
                    If length <> &HFFFF Then bytes = r.ReadBytes(length)
                ElseIf r.ReadUInt64() <> UInt64.MaxValue Then ' PLP chunks
                    Dim chunks As New MemoryStream
                    Dim chunk = r.ReadInt32()
                    While chunk > 0
                        chunks.Write(r.ReadBytes(chunk))
                        chunk = r.ReadInt32()
                    End While
                    bytes = chunks.ToArray()
                End If
            Case &H23, &H63 ' text, ntext
                r.ReadBytes(9)
                Dim length = r.ReadInt32()
                If length >= 0 Then bytes = r.ReadBytes(length)
            Case Else
                ' Other parameter types that SQL Server accepts, such as decimal, money, varbinary
                ' or datetime2, end the whole connection here, because ReadParameter runs outside
                ' Rpc's Try.
                Throw New NotSupportedException("parameter type " & token)
        End Select
        p.Type = "nvarchar"
        p.Value = If(bytes Is Nothing, DBNull.Value, If(token = &HA7 OrElse token = &HAF OrElse token = &H23, Encoding.Latin1, Encoding.Unicode).GetString(bytes))
        Return p
    End Function

    Private Shared Function ProcedureName(ByVal name As String) As String
        name = name.Replace("[", "").Replace("]", "").ToLowerInvariant()
        Return name.Substring(name.LastIndexOf("."c) + 1)
    End Function

    ' A result set whose columns are all output parameters of the call sets those parameters;
    ' every other result goes back to the caller.
    Private Sub RunProcedure(ByVal name As String, ByVal params As List(Of TdsParameter), ByVal results As List(Of TdsResult))
        Dim found As New List(Of TdsResult)
        RunStatement("SELECT body FROM __procedures WHERE name = @name", New List(Of TdsParameter) From {New TdsParameter With {.Name = "@name", .Value = ProcedureName(name)}}, found)
        If found(0).Rows.Count = 0 Then Throw New Exception("Could not find stored procedure '" & name & "'.")
        Dim own As New List(Of TdsResult)
        RunBatch(found(0).Rows(0)(0), params, own)
        For Each result In own
            Dim outputs = If(result.Columns Is Nothing, Nothing, result.Columns.Select(Function(c) params.FirstOrDefault(Function(p) p.IsOutput AndAlso String.Equals(p.Name, "@" & c.Name, StringComparison.OrdinalIgnoreCase))).ToList())
            If outputs Is Nothing OrElse outputs.Contains(Nothing) Then
                results.Add(result)
            ElseIf result.Rows.Count > 0 Then
                For i = 0 To outputs.Count - 1
                    outputs(i).Value = result.Rows(0)(i)
                Next
            End If
        Next
    End Sub

    Public Sub RunBatch(ByVal sql As String, ByVal params As List(Of TdsParameter), ByVal results As List(Of TdsResult))
        ' CREATE PROCEDURE only stores the text after AS, under the lower-case name without its
        ' schema. The declared parameter list is neither kept nor checked, and the body later runs
        ' as SQLite SQL, not T-SQL.
        Dim create = Regex.Match(sql, "^\s*CREATE\s+PROC(EDURE)?\s+([\w\.\[\]]+)(.*?)\bAS\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)
        If create.Success Then
            RunStatement("INSERT OR REPLACE INTO __procedures (name, body) VALUES (@name, @body)", New List(Of TdsParameter) From {
                New TdsParameter With {.Name = "@name", .Value = ProcedureName(create.Groups(2).Value)},
                New TdsParameter With {.Name = "@body", .Value = create.Groups(4).Value}}, results)
            Return
        End If
        ' statements end at a semicolon outside quotes, and before the SET options that SqlClient
        ' appends to a statement without one
        sql = Regex.Replace(sql, "\s(SET\s+(FMTONLY|NO_BROWSETABLE)\s)", ";$1", RegexOptions.IgnoreCase)
        Dim start = 0
        Dim quoted = False
        For i = 0 To sql.Length
            If i < sql.Length AndAlso sql(i) = "'"c Then quoted = Not quoted
            If i = sql.Length OrElse (sql(i) = ";"c AndAlso Not quoted) Then
                If sql.Substring(start, i - start).Trim() <> "" Then RunStatement(sql.Substring(start, i - start), params, results)
                start = i + 1
            End If
        Next
    End Sub

    Private Sub RunStatement(ByVal sql As String, ByVal params As List(Of TdsParameter), ByVal results As List(Of TdsResult))
        Dim result As New TdsResult
        Dim setting = Regex.Match(sql, "^\s*SET\s+(\w+)\s+(\w+)", RegexOptions.IgnoreCase)
        If setting.Success Then
            Dim value = setting.Groups(2).Value.ToUpperInvariant() = "ON"
            Select Case setting.Groups(1).Value.ToUpperInvariant()
                ' Only FMTONLY and NO_BROWSETABLE take effect. Any other SET statement, such as
                ' NOCOUNT or a transaction isolation level, is accepted and ignored, unlike SQL
                ' Server.
                Case "FMTONLY" : m_FmtOnly = value
                Case "NO_BROWSETABLE" : m_BrowseTable = value
            End Select
            results.Add(result)
            Return
        End If
        Using cmd = m_Database.CreateCommand()
            cmd.CommandText = sql
            For Each name As Match In Regex.Matches(sql, "@\w+")
                Dim p = params.FirstOrDefault(Function(x) String.Equals(x.Name, name.Value, StringComparison.OrdinalIgnoreCase))
                If p IsNot Nothing AndAlso Not cmd.Parameters.Contains(name.Value) Then cmd.Parameters.AddWithValue(name.Value, If(p.Value, DBNull.Value))
            Next
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    result.Count = reader.RecordsAffected
                Else
                    Dim schema = reader.GetSchemaTable()
                    result.BrowseTable = m_BrowseTable
                    While Not m_FmtOnly AndAlso reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        result.Rows.Add(values)
                    End While
                    result.Count = result.Rows.Count
                    result.Columns = New List(Of TdsColumn)
                    For i = 0 To reader.FieldCount - 1
                        Dim info = schema.Rows(i)
                        Dim column As New TdsColumn With {.Name = reader.GetName(i), .BaseTable = info("BaseTableName").ToString(), .BaseColumn = info("BaseColumnName").ToString()}
                        If column.BaseColumn = "" Then
                            ' an expression: typed by its first value
                            column.BaseTable = Nothing
                            column.BaseColumn = Nothing
                            Dim first = result.Rows.Select(Function(row) row(i)).FirstOrDefault(Function(v) Not IsDBNull(v))
                            ' An expression column takes bigint, float or nvarchar from its first
                            ' non-null value, and nvarchar when every value is null or FMTONLY
                            ' left no rows. SQL Server instead types it from the expression
                            ' itself.
                            column.Type = If(TypeOf first Is Long, "bigint", If(TypeOf first Is Double, "float", "nvarchar"))
                        Else
                            column.IsKey = info("IsKey") = True
                            column.IsIdentity = info("IsAutoIncrement") = True
                            column.Type = MapType(info("DataTypeName").ToString().ToUpperInvariant())
                        End If
                        result.Columns.Add(column)
                    Next
                End If
            End Using
        End Using
        results.Add(result)
    End Sub

    Private Shared Function MapType(ByVal declared As String) As String
        If declared.Contains("BIGINT") Then Return "bigint"
        If declared.Contains("INT") Then Return "int"
        If declared.Contains("BIT") Then Return "bit"
        If declared.Contains("FLOAT") OrElse declared.Contains("REAL") OrElse declared.Contains("DOUBLE") Then Return "float"
        If declared.Contains("DATE") OrElse declared.Contains("TIME") Then Return "datetime"
        Return "nvarchar"
    End Function

    Private Sub WriteResults(ByVal results As List(Of TdsResult), ByVal doneToken As Byte, ByVal more As Boolean)
        For i = 0 To results.Count - 1
            If results(i).Columns IsNot Nothing Then WriteRows(results(i))
            WriteDone(doneToken, If(more OrElse i < results.Count - 1, 1, 0) Or If(results(i).Count >= 0, &H10, 0), Math.Max(results(i).Count, 0))
        Next
        If results.Count = 0 AndAlso Not more Then WriteDone(doneToken, 0, 0)
    End Sub

    Private Sub WriteRows(ByVal result As TdsResult)
        Dim columns = result.Columns
        m_W.Write(CByte(&H81))
        m_W.Write(CUShort(columns.Count))
        For Each column In columns
            m_W.Write(0UI)
            ' nullable, and read/write unless an identity or an expression
            m_W.Write(CUShort(If(column.IsIdentity, &H11, If(column.BaseColumn Is Nothing, 1, 5))))
            WriteTypeInfo(m_W, column.Type)
            WriteBVarchar(m_W, column.Name)
        Next
        If result.BrowseTable Then ' TABNAME and COLINFO, which SqlCommandBuilder reads
            Dim tables = columns.Where(Function(c) c.BaseTable IsNot Nothing).Select(Function(c) c.BaseTable).Distinct().ToList()
            WriteToken(&HA4, Sub(t)
                                 For Each table In tables
                                     t.Write(CByte(1))
                                     t.Write(CUShort(table.Length))
                                     t.Write(Encoding.Unicode.GetBytes(table))
                                 Next
                             End Sub)
            WriteToken(&HA5, Sub(t)
                                 For i = 0 To columns.Count - 1
                                     Dim c = columns(i)
                                     t.Write(New Byte() {i + 1, tables.IndexOf(c.BaseTable) + 1, If(c.BaseColumn Is Nothing, 4, If(c.IsKey, 8, 0) Or If(c.BaseColumn <> c.Name, &H20, 0))})
                                     If c.BaseColumn IsNot Nothing AndAlso c.BaseColumn <> c.Name Then WriteBVarchar(t, c.BaseColumn)
                                 Next
                             End Sub)
        End If
        For Each row In result.Rows
            m_W.Write(CByte(&HD1))
            For i = 0 To columns.Count - 1
                WriteValue(m_W, columns(i).Type, row(i))
            Next
        Next
    End Sub

    Private Shared Sub WriteTypeInfo(ByVal w As BinaryWriter, ByVal type As String)
        Select Case type
            Case "int" : w.Write(New Byte() {&H26, 4})
            Case "bigint" : w.Write(New Byte() {&H26, 8})
            Case "bit" : w.Write(New Byte() {&H68, 1})
            Case "float" : w.Write(New Byte() {&H6D, 8})
            Case "datetime" : w.Write(New Byte() {&H6F, 8})
            Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, 52}) ' nvarchar(4000)
        End Select
    End Sub

    Private Shared Sub WriteValue(ByVal w As BinaryWriter, ByVal type As String, ByVal value As Object)
        If value Is Nothing OrElse IsDBNull(value) Then
            If type = "nvarchar" Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case "int"
                w.Write(CByte(4))
                w.Write(Convert.ToInt32(value))
            Case "bigint"
                w.Write(CByte(8))
                w.Write(Convert.ToInt64(value))
            Case "bit"
                w.Write(CByte(1))
                w.Write(Convert.ToBoolean(value))
            Case "float"
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(value))
            Case "datetime" ' days since 1900 and 1/300 seconds
                Dim d As DateTime = If(TypeOf value Is String, DateTime.Parse(value, CultureInfo.InvariantCulture), value)
                w.Write(CByte(8))
                w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
        End Select
    End Sub

    Private Sub WriteToken(ByVal token As Byte, ByVal body As Action(Of BinaryWriter))
        Dim data As New MemoryStream
        body(New BinaryWriter(data))
        m_W.Write(token)
        m_W.Write(CUShort(data.Length))
        m_W.Write(data.ToArray())
    End Sub

    Private Sub WriteEnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        WriteToken(&HE3, Sub(t)
                             t.Write(type)
                             WriteBVarchar(t, newValue)
                             WriteBVarchar(t, oldValue)
                         End Sub)
    End Sub

    ' The results before the failure, then the error, which SqlClient throws as a SqlException.
    Private Sub WriteFailure(ByVal results As List(Of TdsResult), ByVal resultToken As Byte, ByVal doneToken As Byte, ByVal message As String)
        WriteResults(results, resultToken, True)
        Console.Error.WriteLine("SQL error: " & message)
        WriteToken(&HAA, Sub(t)
                             ' Every failure is reported as error 50000, severity 16, state 1,
                             ' carrying the SQLite message, rather than the number and severity
                             ' that SQL Server would give.
                             t.Write(50000)
                             t.Write(New Byte() {1, 16})
                             t.Write(CUShort(message.Length))
                             t.Write(Encoding.Unicode.GetBytes(message))
                             WriteBVarchar(t, "SqlServer")
                             WriteBVarchar(t, "")
                             t.Write(1)
                         End Sub)
        WriteDone(doneToken, 2, 0)
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal count As Integer)
        m_W.Write(token)
        m_W.Write(CUShort(status))
        m_W.Write(CUShort(0))
        m_W.Write(CLng(count))
    End Sub

    Private Shared Sub WriteBVarchar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Class
