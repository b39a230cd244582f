Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Starts the SQL Server and mail stand-in for the tests of the collection, on the ports that the
''' configuration files name, with a new data folder and the project's schema scripts.
''' </summary>
Public Class StandIns
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from tests/bin/&lt;configuration&gt;/net10.0/ is the folder holding tests,
    ''' stubs and the project folders, which all paths below start from.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' The name of the folder above the output folder, such as Debug, so the server and the program
    ''' come from the same build configuration.
    ''' </summary>
    Public Shared ReadOnly Configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    ''' <summary>
    ''' One temporary folder per instance: it holds the server's data folder and is where the
    ''' program runs.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("bms-tests").FullName
    Private ReadOnly m_Output As New Text.StringBuilder
    Private ReadOnly m_Server As Process

    Public Sub New()
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", Path.Combine(AppContext.BaseDirectory, "tests.dll.config"))
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        ' The server is given port 1433, which Query connects to, and port 2525 for mail. It then
        ' gets the data folder, followed by the scripts in the order they run.
        For Each arg In {Path.Combine(Root, "stubs", "SqlServer", "bin", Configuration, "net10.0", "SqlServer.dll"), "1433", "2525", Path.Combine(Folder, "data"), Path.Combine(Root, "001_bms", "sql", "BMS.sql"), Path.Combine(Root, "002_EDKB01DB2", "sql", "EDOKA.sql"), Path.Combine(Root, "stubs", "sample.sql")}
            info.ArgumentList.Add(arg)
        Next
        m_Server = Process.Start(info)
        ' Output lines arrive on other threads while tests read them through Printed, hence the
        ' lock. The handler is attached before BeginOutputReadLine so no line is missed.
        AddHandler m_Server.OutputDataReceived, Sub(sender, e)
                                                    SyncLock m_Output
                                                        m_Output.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        m_Server.BeginOutputReadLine()
        Assert.True(WaitFor("ready"), "the stand-in did not start")
        ' DB2 with its tables, without the sample rows: the tests make their own
        Db2(File.ReadAllText(Path.Combine(Root, "stubs", "DB2", "DB2.sql")) & "DELETE FROM HOST; DELETE FROM ZV; DELETE FROM BL;")
    End Sub

    Public Function Db2(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using connection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Folder, "data", "DB2.sqlite")), cmd = connection.CreateCommand()
            connection.Open()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            table.Load(cmd.ExecuteReader())
        End Using
        Return table
    End Function

    ' Runs EDKB01DB2 as its users do, in the test folder, and returns what it printed.
    Public Function RunProgram(ByVal ParamArray args() As String) As String
        ' Because the program runs in Folder, files it writes to its current folder, such as the
        ' unload XML, land where the tests look for them.
        Dim info As New ProcessStartInfo("dotnet") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(Root, "002_EDKB01DB2", "src", "bin", Configuration, "net10.0", "EDKB01DB2.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using program = Process.Start(info)
            ' Output is read asynchronously before waiting, so a full pipe cannot stall the
            ' program. After two minutes the process tree is killed, and whatever was read is
            ' returned.
            Dim output = program.StandardOutput.ReadToEndAsync()
            If Not program.WaitForExit(120000) Then program.Kill(True)
            Return output.Result
        End Using
    End Function

    ' Whether the stand-in has printed the text, such as a mail that it received.
    Public Function Printed(ByVal text As String) As Boolean
        SyncLock m_Output
            Return m_Output.ToString().Contains(text)
        End SyncLock
    End Function

    ''' <summary>
    ''' Up to 100 checks, 100 ms apart, for about ten seconds in all.
    ''' </summary>
    Public Function WaitFor(ByVal text As String) As Boolean
        For i = 1 To 100
            If Printed(text) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Shared Function Query(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        ' Fill also runs INSERTs, returning an empty table for them.
        Using sqlDap As New SqlDataAdapter(sql, "Data Source=127.0.0.1,1433;Initial Catalog=" & database & ";User ID=sa;Password=tests")
            For i = 0 To values.Length - 1
                sqlDap.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            sqlDap.Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Waits for the exit before deleting Folder, whose files the server may still hold open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Kill(True)
        m_Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' Ties the name to the fixture: xUnit creates one StandIns for all classes in the collection and
''' disposes it after their last test.
''' </summary>
<CollectionDefinition("stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class
