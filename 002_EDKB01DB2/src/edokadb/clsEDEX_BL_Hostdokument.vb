Namespace edokadb
' Module1 only creates this table object.
Public Class clsEDEX_BL_Hostdokument
End Class
End Namespace
