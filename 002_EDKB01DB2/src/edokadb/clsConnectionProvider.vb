Imports System.Data.SqlClient

Namespace edokadb
''' <summary>
''' Holds a connection and its pending transaction, which table objects that are handed this
''' provider share.
''' </summary>
Public Class clsConnectionProvider
    ''' <summary>
    ''' This is the one connection used by every table object handed this provider. It starts
    ''' without a connection string, which sConnectionString supplies.
    ''' </summary>
    Private m_scoDBConnection As New SqlConnection
    Private m_stCurrentTransaction As SqlTransaction

    Public Property sConnectionString() As String
        Get
            Return m_scoDBConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            ' SqlConnection accepts a new connection string only while it is closed; setting one
            ' on an open connection throws InvalidOperationException.
            m_scoDBConnection.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property scoDBConnection() As SqlConnection
        Get
            Return m_scoDBConnection
        End Get
    End Property

    Public ReadOnly Property bIsTransactionPending() As Boolean
        Get
            Return Not m_stCurrentTransaction Is Nothing
        End Get
    End Property

    Public ReadOnly Property stCurrentTransaction() As SqlTransaction
        Get
            Return m_stCurrentTransaction
        End Get
    End Property
End Class
End Namespace
