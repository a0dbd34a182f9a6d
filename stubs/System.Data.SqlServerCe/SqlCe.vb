' Stand-in for System.Data.SqlServerCe (SQL Server Compact).
Namespace System.Data.SqlServerCe
    Public Class SqlCeConnection
    End Class
    Public Class SqlCeCommand
    End Class
End Namespace
