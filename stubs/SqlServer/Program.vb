' Stand-in for Microsoft SQL Server, for this machine only: it speaks TDS 7.4 on 127.0.0.1 and
' keeps each database as a SQLite file. It also receives mail on a second loopback port and prints it.
Imports System.Net
Imports System.Text.RegularExpressions

Module Program
    Public DataFolder As String

    ' SqlServer <port> <smtpPort> <dataFolder> [schemaScript ...]
    Sub Main(ByVal args As String())
        DataFolder = Path.GetFullPath(args(2))
        Directory.CreateDirectory(DataFolder)
        Dim existing As New List(Of String)
        For Each f In Directory.GetFiles(DataFolder, "*.db")
            existing.Add(Path.GetFileNameWithoutExtension(f))
        Next
        For Each script In args.Skip(3)
            RunScript(script, existing)
        Next

        Dim smtp = netDumbster.smtp.Configuration.Configure().WithAddress(IPAddress.Loopback).WithPort(CInt(args(1))).Build()
        AddHandler smtp.MessageReceived, AddressOf PrintMail

        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServer stand-in ready on 127.0.0.1," & args(0) & ", mail on " & args(1))
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Public Function OpenDatabase(ByVal name As String) As SqliteConnection
        Dim connection As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, name.ToLowerInvariant() & ".db"))
        connection.Open()
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY, body TEXT)"
            cmd.ExecuteNonQuery()
        End Using
        Return connection
    End Function

    ' Batches are divided by GO lines; a "USE name" batch names the database of those that follow,
    ' which are run only where that database did not exist when the stand-in started.
    Private Sub RunScript(ByVal file As String, ByVal existing As List(Of String))
        Dim session As TdsSession = Nothing
        For Each batch In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim use = Regex.Match(batch, "^\s*USE\s+(\w+)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If use.Success Then
                session = If(existing.Contains(use.Groups(1).Value.ToLowerInvariant()), Nothing, New TdsSession(OpenDatabase(use.Groups(1).Value)))
            ElseIf session IsNot Nothing AndAlso batch.Trim() <> "" Then
                session.RunBatch(batch, New List(Of TdsParameter), New List(Of TdsResult))
            End If
        Next
    End Sub

    Private Sub PrintMail(ByVal sender As Object, ByVal e As netDumbster.smtp.MessageReceivedArgs)
        Dim mail = MimeKit.MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(e.Message.Data)))
        Console.WriteLine("MAIL To: " & mail.To.ToString() & vbLf & "Subject: " & mail.Subject & vbLf & mail.TextBody & vbLf & "END MAIL")
    End Sub
End Module
