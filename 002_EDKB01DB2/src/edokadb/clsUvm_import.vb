Namespace edokadb
' Module1 only creates this table object.
Public Class clsUvm_import
End Class
End Namespace
