' Builds SQL Server connection strings for the host, ZV, BL and journal databases from application
' settings, varying only Initial Catalog, takes the DB2 string as stored, and hands four of them
' to Module1's connection objects.
Namespace EDOKA
Public Class DB_Connection

    ''' <summary>
    ''' Shared constructor: it runs once, before the first instance is created, so Module1's strings
    ''' are unset until code touches DB_Connection.
    ''' </summary>
    Shared Sub New()
        Module1.sConnectionString_Host = "" & _
            "Data Source=" & My.Settings.DataSource & _
            ";Initial Catalog=" & My.Settings.HOSTConn & _
            ";Persist Security Info=True" & _
            ";User ID=" & My.Settings.UserID & _
            ";Password=" & My.Settings.Password

        Module1.sConnectionString_ZV = "" & _
            "Data Source=" & My.Settings.DataSource & _
            ";Initial Catalog=" & My.Settings.ZVConn & _
            ";Persist Security Info=True" & _
            ";User ID=" & My.Settings.UserID & _
            ";Password=" & My.Settings.Password

        Module1.sConnectionstring_BL = "" & _
            "Data Source=" & My.Settings.DataSource & _
            ";Initial Catalog=" & My.Settings.BLConn & _
            ";Persist Security Info=True" & _
            ";User ID=" & My.Settings.UserID & _
            ";Password=" & My.Settings.Password

        Module1.sConnectionString_journale = "" & _
            "Data Source=" & My.Settings.DataSource & _
            ";Initial Catalog=" & My.Settings.JournaleConn & _
            ";Persist Security Info=True" & _
            ";User ID=" & My.Settings.UserID & _
            ";Password=" & My.Settings.Password

        ' Copied verbatim and, unlike the other four, not assigned to any connection object here.
        Module1.sConnectionstring_DB2 = My.Settings.DB2Connection

        Module1.conn_host.sConnectionString = Module1.sConnectionString_Host
        Module1.conn_bl.sConnectionString = Module1.sConnectionstring_BL
        Module1.conn_zv.sConnectionString = Module1.sConnectionString_ZV
        Module1.conn_journale.sConnectionString = Module1.sConnectionString_journale
    End Sub

End Class
End Namespace
