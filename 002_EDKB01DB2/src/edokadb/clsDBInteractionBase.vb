Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb
''' <summary>
''' Base of the table classes. A table object owns a local connection until it is handed a
''' connection provider; then it uses the provider's connection and transaction.
''' </summary>
Public MustInherit Class clsDBInteractionBase
    Protected m_scoMainConnection As SqlConnection
    Protected m_bMainConnectionIsCreatedLocal As Boolean
    Protected m_cpMainConnectionProvider As clsConnectionProvider
    Protected m_iErrorCode As SqlInt32

    Public Sub New()
        m_scoMainConnection = New SqlConnection
        m_bMainConnectionIsCreatedLocal = True
    End Sub

    Public MustOverride Function Insert() As Boolean
    Public MustOverride Function SelectAll() As DataTable

    Public WriteOnly Property cpMainConnectionProvider() As clsConnectionProvider
        Set(ByVal Value As clsConnectionProvider)
            m_cpMainConnectionProvider = Value
            m_scoMainConnection = Value.scoDBConnection
            m_bMainConnectionIsCreatedLocal = False
        End Set
    End Property
End Class
End Namespace
