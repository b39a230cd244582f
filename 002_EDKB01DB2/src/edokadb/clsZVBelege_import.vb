' Callers fill the SqlString, SqlDateTime and SqlDouble properties, and Insert sends each value as
' a named parameter of pr_ZVBelege_import_Insert; SelectAll returns every row from
' pr_ZVBelege_import_SelectAll as a DataTable. The connection, its created-locally flag, the
' connection provider and the error code field are inherited from clsDBInteractionBase. Both
' methods follow the same sequence: build a command, attach the connection, open it when owned
' locally or join a pending transaction, run, read the @iErrorCode output, then close and dispose
' in Finally. A nonzero code or any other failure surfaces as an exception wrapping the original.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb
''' <summary>
''' An instance keeps its field values after Insert, so reusing it for another row sends any field
''' not overwritten with the previous row's value.
''' </summary>
Public Class clsZVBelege_import
    Inherits clsDBInteractionBase


#Region "Member Variables"
    ''' <summary>
    ''' Fields start as the Null value of their Sql type, so any field never set through its
    ''' property is sent to the procedure as a database NULL.
    ''' </summary>
    Private m_daInsertTimestamp As SqlDateTime
    Private m_daValdat As SqlDateTime
    Private m_fBetrag As SqlDouble
    Private m_sNRPAR00 As SqlString
    Private m_sNEVVG02 As SqlString
    Private m_sCDWAEAI As SqlString
    Private m_sBTBET00 As SqlString
    Private m_sNRAUF00 As SqlString
    Private m_sDMARC00 As SqlString
    Private m_sNEVVG00 As SqlString
    Private m_sNRPOS00 As SqlString
    Private m_sNRREF00 As SqlString
    Private m_sCDZAH00 As SqlString
    Private m_sCDVARC00 As SqlString
    Private m_sNRDOT00 As SqlString
    Private m_sBEEAD00 As SqlString
    Private m_sNRPCK00 As SqlString
    Private m_sBESAD00 As SqlString
    Private m_sDMVAL00 As SqlString
    Private m_sNRDOC00 As SqlString
    Private m_sNRBCL00 As SqlString
    Private m_sNEVVG01 As SqlString
#End Region


#Region "CRUD methods"
    ''' <summary>
    ''' Returns True only when the procedure ran and reported AllOk; it never returns False, because
    ''' every failure becomes an exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_ZVBelege_import_Insert]"
        cmdToExecute.CommandType = CommandType.StoredProcedure


        ' Uses the inherited connection as is; whether it is opened here depends on
        ' m_bMainConnectionIsCreatedLocal below.
        cmdToExecute.Connection = m_scoMainConnection


        Try
            ' SqlClient binds stored-procedure parameters by name, so the order of these Add calls
            ' does not matter, but each name must match the procedure's. Each VarChar parameter
            ' has Size 50, so at most 50 characters are sent; a 60-character sNRDOT00 arrives
            ' truncated.
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRDOT00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRDOT00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sBEEAD00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBEEAD00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sCDVARC00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sCDVARC00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRREF00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRREF00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sCDZAH00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sCDZAH00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRPCK00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRPCK00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRBCL00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRBCL00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNEVVG01", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNEVVG01))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRDOC00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRDOC00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sBESAD00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBESAD00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sDMVAL00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sDMVAL00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sCDWAEAI", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sCDWAEAI))
            cmdToExecute.Parameters.Add(New SqlParameter("@sBTBET00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sBTBET00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRPAR00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRPAR00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNEVVG02", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNEVVG02))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNEVVG00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNEVVG00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRPOS00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRPOS00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sNRAUF00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sNRAUF00))
            cmdToExecute.Parameters.Add(New SqlParameter("@sDMARC00", SqlDbType.VarChar, 50, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sDMARC00))
            cmdToExecute.Parameters.Add(New SqlParameter("@daInsertTimestamp", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daInsertTimestamp))
            ' Property daValdat feeds @davaldat and fBetrag feeds @fbetrag; the names differ only
            ' in case.
            cmdToExecute.Parameters.Add(New SqlParameter("@davaldat", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daValdat))
            cmdToExecute.Parameters.Add(New SqlParameter("@fbetrag", SqlDbType.Float, 8, ParameterDirection.Input, True, 38, 0, "", DataRowVersion.Proposed, m_fBetrag))
            ' Declared Output so the procedure can write a status into it, which is read back
            ' after execution.
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            ' A connection created by this object is opened here and closed in Finally. A shared
            ' one is not opened here, and the command joins the provider's transaction only when
            ' one is pending; otherwise it runs outside any transaction.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            cmdToExecute.ExecuteNonQuery()

            ' Output values are filled in only after execution, so the code is checked here. AllOk
            ' is 0, and any other value, or NULL, raises; a returned 5 produces a message ending
            ' in ErrorCode: 5.
            Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32)
            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_ZVBelege_import_Insert' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            End If

            Return (True)
        Catch ex As Exception
            ' The code-check exception above is also caught here, so callers always get this outer
            ' message with the specific cause in InnerException.
            Throw New Exception("clsZVBelege_import::Insert::Error occured.", ex)
        Finally
            ' Finally runs on success and failure alike, so a locally created connection is closed
            ' and the command disposed even after an exception.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all rows in a table named ZVBelege_import; a result with zero rows gives an empty
    ''' table, never Nothing.
    ''' </summary>
    Public Overrides Function SelectAll() As DataTable
        Dim cmdToExecute As SqlCommand = New SqlCommand

        cmdToExecute.CommandText = "dbo.[pr_ZVBelege_import_SelectAll]"
        cmdToExecute.CommandType = CommandType.StoredProcedure


        Dim toReturn As DataTable = New DataTable("ZVBelege_import")
        ' The adapter holds a reference to cmdToExecute, so the connection assigned on the next
        ' line and any transaction set later still apply to it.
        Dim apToFill As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)
        cmdToExecute.Connection = m_scoMainConnection

        Try
            cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            Else
                If m_cpMainConnectionProvider.bIsTransactionPending = True Then
                    cmdToExecute.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            ' Fill opens a closed connection itself and closes it again, so this also works when a
            ' shared connection is not open; it reads the whole result set before returning.
            apToFill.Fill(toReturn)

            ' The output code becomes readable only once Fill has closed its reader, which is why
            ' it is checked after Fill. On a nonzero code the filled rows are never returned.
            Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlInt32)
            If Not Me.m_iErrorCode.Equals(New SqlInt32(LLBLError.AllOk)) Then
                Throw New Exception("Stored Procedure 'pr_ZVBelege_import_SelectAll' reported the ErrorCode: " + Me.m_iErrorCode.ToString())
            End If

            Return (toReturn)
        Catch ex As Exception
            Throw New Exception("clsZVBelege_import::SelectAll::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmdToExecute.Dispose()
            ' The returned DataTable stays usable after the adapter and command are disposed
            ' because it holds its rows independently of both.
            apToFill.Dispose()
        End Try
    End Function
#End Region


#Region "Public Properties"
    Public Property sNRDOT00() As SqlString
        Get
            Return m_sNRDOT00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRDOT00 = Value
        End Set
    End Property

    Public Property sBEEAD00() As SqlString
        Get
            Return m_sBEEAD00
        End Get
        Set(ByVal Value As SqlString)
            m_sBEEAD00 = Value
        End Set
    End Property

    Public Property sCDVARC00() As SqlString
        Get
            Return m_sCDVARC00
        End Get
        Set(ByVal Value As SqlString)
            m_sCDVARC00 = Value
        End Set
    End Property

    Public Property sNRREF00() As SqlString
        Get
            Return m_sNRREF00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRREF00 = Value
        End Set
    End Property

    Public Property sCDZAH00() As SqlString
        Get
            Return m_sCDZAH00
        End Get
        Set(ByVal Value As SqlString)
            m_sCDZAH00 = Value
        End Set
    End Property

    Public Property sNRPCK00() As SqlString
        Get
            Return m_sNRPCK00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRPCK00 = Value
        End Set
    End Property

    Public Property sNRBCL00() As SqlString
        Get
            Return m_sNRBCL00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRBCL00 = Value
        End Set
    End Property

    Public Property sNEVVG01() As SqlString
        Get
            Return m_sNEVVG01
        End Get
        Set(ByVal Value As SqlString)
            m_sNEVVG01 = Value
        End Set
    End Property

    Public Property sNRDOC00() As SqlString
        Get
            Return m_sNRDOC00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRDOC00 = Value
        End Set
    End Property

    Public Property sBESAD00() As SqlString
        Get
            Return m_sBESAD00
        End Get
        Set(ByVal Value As SqlString)
            m_sBESAD00 = Value
        End Set
    End Property

    Public Property sDMVAL00() As SqlString
        Get
            Return m_sDMVAL00
        End Get
        Set(ByVal Value As SqlString)
            m_sDMVAL00 = Value
        End Set
    End Property

    Public Property sCDWAEAI() As SqlString
        Get
            Return m_sCDWAEAI
        End Get
        Set(ByVal Value As SqlString)
            m_sCDWAEAI = Value
        End Set
    End Property

    Public Property sBTBET00() As SqlString
        Get
            Return m_sBTBET00
        End Get
        Set(ByVal Value As SqlString)
            m_sBTBET00 = Value
        End Set
    End Property

    Public Property sNRPAR00() As SqlString
        Get
            Return m_sNRPAR00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRPAR00 = Value
        End Set
    End Property

    Public Property sNEVVG02() As SqlString
        Get
            Return m_sNEVVG02
        End Get
        Set(ByVal Value As SqlString)
            m_sNEVVG02 = Value
        End Set
    End Property

    Public Property sNEVVG00() As SqlString
        Get
            Return m_sNEVVG00
        End Get
        Set(ByVal Value As SqlString)
            m_sNEVVG00 = Value
        End Set
    End Property

    Public Property sNRPOS00() As SqlString
        Get
            Return m_sNRPOS00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRPOS00 = Value
        End Set
    End Property

    Public Property sNRAUF00() As SqlString
        Get
            Return m_sNRAUF00
        End Get
        Set(ByVal Value As SqlString)
            m_sNRAUF00 = Value
        End Set
    End Property

    Public Property sDMARC00() As SqlString
        Get
            Return m_sDMARC00
        End Get
        Set(ByVal Value As SqlString)
            m_sDMARC00 = Value
        End Set
    End Property
    ''' <summary>
    ''' SqlDateTime accepts only dates from 1753 through 9999, so an out-of-range date fails when
    ''' the caller builds the SqlDateTime, before Insert is reached.
    ''' </summary>
    Public Property daInsertTimestamp() As SqlDateTime
        Get
            Return m_daInsertTimestamp
        End Get
        Set(ByVal Value As SqlDateTime)
            m_daInsertTimestamp = Value
        End Set
    End Property

    Public Property daValdat() As SqlDateTime
        Get
            Return m_daValdat
        End Get
        Set(ByVal Value As SqlDateTime)
            m_daValdat = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as SQL float, the same 8-byte double this SqlDouble holds, so the value reaches the
    ''' procedure without rounding.
    ''' </summary>
    Public Property fBetrag() As SqlDouble
        Get
            Return m_fBetrag
        End Get
        Set(ByVal Value As SqlDouble)
            m_fBetrag = Value
        End Set
    End Property
#End Region

End Class
End Namespace
