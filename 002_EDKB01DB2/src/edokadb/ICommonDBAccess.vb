' Defines LLBLError, whose AllOk (zero) marks stored-procedure success, and the insert, update,
' delete and select contract.
Imports System.Data
Imports System.Data.SqlClient

Namespace edokadb
Public Enum LLBLError
    AllOk = 0
End Enum

Public Interface ICommonDBAccess

    Function Insert() As Boolean
    Function Update() As Boolean
    Function Delete() As Boolean
    Function SelectOne() As DataTable
    Function SelectAll() As DataTable


End Interface
End Namespace
